Imports ComponentSpace.SAML2.Bindings
Imports ComponentSpace.SAML2.Protocols

Namespace Authentication.Federated.SAML.SingleSignon

  ''' <summary>The assertion consumer for HTTP-POST (web.config: */saml-sso-post.ashx): the identity provider's posted Response signs the user on.</summary>
  Public Class HTTPPostBindingHandler
    Inherits BindingHandler

    Public Overrides ReadOnly Property BindingType As String
      Get
        Return "HTTP-POST"
      End Get
    End Property

    Public Overrides Sub ProcessRequest(context As HttpContext)
      MyBase.ProcessRequest(context)
      Dim responseXml As XmlElement = Nothing
      Dim relayState As String = Nothing
      Try
        ' The return value is not used, since this endpoint only takes Responses; a malformed
        ' message is logged and responseXml stays Nothing for AuthenticateSAMLResponse.
        HTTPPostBinding.ReceiveMessage(context.Request, responseXml, relayState)
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException
        Globals.objDebug.Log(ClassLib.DebugLevels.dlComments, "HTTPPostBindingHandler: unreadable SAML message: " & ex.Message)
      End Try
      setRelayState(relayState)
      ' Unlike the redirect handler, no verified flag is passed here.
      AuthenticateSAMLResponse(responseXml)
      Globals.CleanupVariables()
    End Sub
  End Class

  ''' <summary>The assertion consumer for HTTP-Redirect (web.config: */saml-sso-redirect.ashx): the Response's signature is on the query string.</summary>
  Public Class HTTPRedirectBindingHandler
    Inherits BindingHandler

    Public Overrides ReadOnly Property BindingType As String
      Get
        Return "HTTP-Redirect"
      End Get
    End Property

    Public Overrides Sub ProcessRequest(context As HttpContext)
      MyBase.ProcessRequest(context)
      Dim responseXml As XmlElement = Nothing
      Dim relayState As String = Nothing
      ' Stays False unless a signing certificate verifies the query-string signature; it is then
      ' passed to AuthenticateSAMLResponse.
      Dim verified As Boolean = False
      Try
        HTTPRedirectBinding.ReceiveMessage(context.Request, responseXml, relayState)
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is IO.InvalidDataException
        Globals.objDebug.Log(ClassLib.DebugLevels.dlComments, "HTTPRedirectBindingHandler: unreadable SAML message: " & ex.Message)
      End Try
      setRelayState(relayState)
      ' An invalid or unsigned Response skips the check with no error set here, and goes on with
      ' verified False.
      If SAMLResponse.IsValid(responseXml) AndAlso HTTPRedirectBinding.IsSigned(context.Request) Then
        Dim issuer As ComponentSpace.SAML2.Assertions.Issuer = New SAMLResponse(responseXml).Issuer
        ' The identity provider is found by the Issuer's entity ID; without an Issuer, IdPInfo
        ' keeps whatever value it already held.
        If issuer IsNot Nothing Then IdPInfo = Globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(issuer.NameIdentifier)
        If IdPInfo IsNot Nothing Then
          ' Exists stops at the first signing certificate whose public key verifies the signature.
          verified = IdPInfo.getSigningCertificates(True).Exists(Function(c) HTTPRedirectBinding.VerifySignature(context.Request, c.Cert.PublicKey.Key))
        End If
        ' This also covers an issuer with no matching identity provider.
        If Not verified Then SetSAMLResponseError("Unable to verify SAML response signature")
      End If
      ' For example, a signed Response from an unknown issuer reaches here with verified False and
      ' the error already set.
      AuthenticateSAMLResponse(responseXml, verified)
      Globals.CleanupVariables()
    End Sub
  End Class

End Namespace
