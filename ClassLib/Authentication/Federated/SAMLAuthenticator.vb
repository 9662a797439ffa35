Imports ComponentSpace.SAML2.Protocols

Namespace ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML

  ''' <summary>
  ''' Proves a user by a SAML assertion of one of the organisation's identity providers: signed by
  ''' that provider (the assertion itself, or the response that carried it when signatureVerified),
  ''' within its validity time, for our service provider as audience. The subject's NameID is the
  ''' login name. On success the session is remembered with the provider, the NameID and the
  ''' session index (samlsessions), for single logout.
  ''' </summary>
  Public Class SAMLAuthenticator
    Implements IAuthenticator

    ''' <summary>
    ''' Namespace of the SAML assertion elements; only Assertion, Issuer, Conditions, Subject and
    ''' the other children in this namespace are recognised.
    ''' </summary>
    Private Const AssertionNS As String = "urn:oasis:names:tc:SAML:2.0:assertion"
    Private ReadOnly m_globals As SILGlobals
    Private ReadOnly m_assertion As XmlElement
    Private ReadOnly m_sp As SPInformation
    ''' <summary>
    ''' This is not ReadOnly because, when no provider was passed in, Authenticate looks it up by
    ''' the assertion's Issuer and keeps it here.
    ''' </summary>
    Private m_idp As IdPInformation
    Private ReadOnly m_signatureVerified As Boolean
    ''' <summary>
    ''' This is set from the NameID at the subject check and is empty before then.
    ''' </summary>
    Private m_loginName As String = ""
    Private m_status As String = ""

    Public Sub New(globals As SILGlobals, assertion As Object, sp As SPInformation, idp As IdPInformation, signatureVerified As Boolean)
      m_globals = globals
      ' TryCast gives Nothing for anything that is not an XmlElement, and Authenticate then fails
      ' at its first check.
      m_assertion = TryCast(assertion, XmlElement)
      m_sp = sp
      m_idp = idp
      m_signatureVerified = signatureVerified
    End Sub

    ''' <summary>An assertion on its own: the provider is found by its Issuer.</summary>
    Public Sub New(globals As SILGlobals, assertion As XmlElement, signatureVerified As Boolean)
      Me.New(globals, assertion, globals.objEngine.orgEngine.InstGetSAMLSP(), Nothing, signatureVerified)
    End Sub

    ''' <summary>An authenticator that fails with the description.</summary>
    Public Shared Function MakeFailureAuthenticator(description As String) As IAuthenticator
      ' The assertion is null, so Authenticate fails at once. Because m_status is already set, it
      ' reports this description instead of the generic "No SAML assertion".
      Return New SAMLAuthenticator(Nothing, Nothing, Nothing, Nothing, False) With {.m_status = description}
    End Function

    Public ReadOnly Property LoginName As String Implements IAuthenticator.LoginName
      Get
        Return m_loginName
      End Get
    End Property

    Public ReadOnly Property StatusDescription As String Implements IAuthenticator.StatusDescription
      Get
        Return m_status
      End Get
    End Property

    Private Function Fail(description As String) As Boolean
      m_status = description
      Return False
    End Function

    Private Function Element(parent As XmlElement, name As String) As XmlElement
      ' Finds a direct child in the assertion namespace by its local name, whatever prefix the
      ' issuer used. A Nothing parent gives Nothing, so lookups can be chained as
      ' Element(Element(...)).
      Return If(parent Is Nothing, Nothing, CType(parent.SelectSingleNode("*[local-name()='" & name & "' and namespace-uri()='" & AssertionNS & "']"), XmlElement))
    End Function

    Public Function Authenticate() As Boolean Implements IAuthenticator.Authenticate
      If m_assertion Is Nothing Then Return Fail(If(m_status = "", "No SAML assertion", m_status))
      If m_assertion.LocalName <> "Assertion" OrElse m_assertion.NamespaceURI <> AssertionNS Then Return Fail("Not a SAML assertion")
      Dim issuer As XmlElement = Element(m_assertion, "Issuer")
      If issuer Is Nothing Then Return Fail("The SAML assertion has no issuer")
      If m_idp Is Nothing Then m_idp = m_globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(issuer.InnerText.Trim())
      ' The EntityID comparison also applies to a provider passed to the constructor: it must be
      ' the one named by the Issuer.
      If m_idp Is Nothing OrElse m_idp.EntityID <> issuer.InnerText.Trim() Then Return Fail("The SAML assertion's issuer is not an identity provider of this organization")
      ' This is skipped when the caller has already verified the carrying response. Otherwise the
      ' assertion itself must be signed and must verify against at least one enabled, in-date
      ' signing certificate of the provider.
      If Not m_signatureVerified AndAlso Not (SAMLMessageSignature.IsSigned(m_assertion) AndAlso
          m_idp.getSigningCertificates(True).Exists(Function(c) SAMLMessageSignature.Verify(m_assertion, c.Cert))) Then
        Return Fail("The SAML assertion is not signed by the identity provider")
      End If
      Dim conditions As XmlElement = Element(m_assertion, "Conditions")
      If conditions IsNot Nothing Then
        ' Allows for clock differences with the provider. With NotBefore at 10:00 UTC the
        ' assertion is accepted from 9:57. With NotOnOrAfter at 10:00 it is accepted until just
        ' before 10:03.
        Dim skew As TimeSpan = TimeSpan.FromMinutes(3)
        If conditions.HasAttribute("NotBefore") AndAlso XmlConvert.ToDateTime(conditions.GetAttribute("NotBefore"), XmlDateTimeSerializationMode.Utc) > DateTime.UtcNow + skew Then Return Fail("The SAML assertion is not valid yet")
        If conditions.HasAttribute("NotOnOrAfter") AndAlso XmlConvert.ToDateTime(conditions.GetAttribute("NotOnOrAfter"), XmlDateTimeSerializationMode.Utc) <= DateTime.UtcNow - skew Then Return Fail("The SAML assertion has expired")
        Dim audience As XmlElement = Element(Element(conditions, "AudienceRestriction"), "Audience")
        ' Only the first Audience of the first AudienceRestriction is compared. When an audience
        ' is present, a missing service provider fails.
        If audience IsNot Nothing AndAlso (m_sp Is Nothing OrElse audience.InnerText.Trim() <> m_sp.EntityID) Then Return Fail("The SAML assertion is meant for another service provider")
      End If
      Dim nameID As XmlElement = Element(Element(m_assertion, "Subject"), "NameID")
      If nameID Is Nothing OrElse nameID.InnerText.Trim() = "" Then Return Fail("The SAML assertion names no subject")
      m_loginName = nameID.InnerText.Trim()
      Dim statement As XmlElement = Element(m_assertion, "AuthnStatement")
      ' GetAttribute returns an empty string when SessionIndex is absent, so a missing statement
      ' or attribute is stored as "".
      Dim sessionIndex As String = If(statement Is Nothing, "", statement.GetAttribute("SessionIndex"))
      Dim sessionID As String = m_globals.objSession.SessionId
      ' Keeps one row per web session: any earlier SAML session recorded for this session is
      ' replaced by this sign-on.
      m_globals.objWrap.Execute("DELETE FROM samlsessions WHERE SessionID=@p0", sessionID)
      ' The whole NameID element is stored alongside its text. The provider's DatabaseID must
      ' parse as an integer, or CInt throws.
      m_globals.objWrap.Execute("INSERT INTO samlsessions (SessionID, IdPID, NameID, NameIDXml, SessionIndex) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                sessionID, CInt(m_idp.DatabaseID), m_loginName, nameID.OuterXml, sessionIndex)
      Return True
    End Function

  End Class

End Namespace
