Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Bindings

Namespace Authentication.Federated.SAML.SingleLogout
  Public MustInherit Class BindingHandler
    Inherits OrgUrlHttpHandler

    Private m_relaystate As String
    ''' <summary>
    ''' Contains the name-value pairs from m_relaystate
    ''' </summary>
    Private m_relaystatequeryhash As Specialized.NameValueCollection
    Private m_sp As SPInformation
    Private m_idp As IdPInformation
    ''' <summary>
    ''' Starts empty so a status message built from it before any error is set is the empty string,
    ''' not Nothing.
    ''' </summary>
    Private m_statusdesc As String = String.Empty

    MustOverride ReadOnly Property BindingType As String

    Public Overrides ReadOnly Property IsReusable As Boolean
      Get
        ' The handler keeps per-message state in its fields (relay state, IdP, status text), so
        ' each request needs its own instance.
        Return False
      End Get
    End Property

    Public Overrides Sub ProcessRequest(context As Web.HttpContext)
      ' Order matters here: the org ID must be resolved before Integer.Parse reads it, which
      ' throws if OrgID is not numeric. SPInfo is loaded fresh for every request.
      MyBase.ProcessRequest(context)
      Globals.InitVariables(True)
      Globals.objDebug.Log(LogLevels.LogImportantInfoRareEvent, "---------- SAML Single Logout Binding Handler starting ----------")
      Globals.objDebug.Log(LogLevels.LogImportantInfoRareEvent, $"Binding type: {BindingType}")
      Call Globals.GetIncomingAgentInfo()
      Globals.GetOrgID(UrlOrgID)
      Globals.objUser.ActAsAutomation(Integer.Parse(Globals.OrgID), True)
      m_sp = Globals.objEngine.orgEngine.InstGetSAMLSP
    End Sub

    ''' <summary>
    ''' Must be called before ProcessLogoutMessage. SetSAMLResponseError, SetSAMLResponseSuccess and
    ''' ProcessLogoutResponse all use m_relaystatequeryhash without a null check. An empty or
    ''' Nothing relay state gives an empty collection.
    ''' </summary>
    Protected Sub setRelayState(RelayState As String)
      ' The raw value is kept unchanged and echoed back to the IdP in the logout response.
      m_relaystate = RelayState
      If String.IsNullOrEmpty(RelayState) Then
        RelayState = String.Empty
      End If
      m_relaystatequeryhash = Web.HttpUtility.ParseQueryString(RelayState)
    End Sub

    ''' <summary>
    ''' Process an incoming SAML logout request or response
    ''' </summary>
    ''' <param name="MessageXML">Logout message to be processed</param>
    ''' <param name="IsRequest">True if message is a logout request; False if the message is a logout response</param>
    Protected Sub ProcessLogoutMessage(MessageXML As Xml.XmlElement, IsRequest As Boolean)
      If IsRequest Then
        If Protocols.LogoutRequest.IsValid(MessageXML) Then
          Call ProcessLogoutRequest(MessageXML)
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ProcessLogoutMessage: Invalid SAML logout request XML")
          Globals.MyResponse.Write("Invalid SAML logout request")
        End If
      Else
        If Protocols.LogoutResponse.IsValid(MessageXML) Then
          Call ProcessLogoutResponse(MessageXML)
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ProcessLogoutMessage: Invalid SAML logout response XML")
          Globals.MyResponse.Write("Invalid SAML logout response")
        End If
      End If
    End Sub

    ''' <summary>
    ''' Process an incoming SAML logout request
    ''' </summary>
    ''' <param name="requestXml">Root XML element of the logout request message to process</param>
    Protected Sub ProcessLogoutRequest(requestXml As Xml.XmlElement)
      Dim request As New Protocols.LogoutRequest(requestXml)
      Dim SAMLStatus As New Protocols.Status()

      ' Validate the message destination points to our endpoint and find the IdP that is sending this message
      If ValidateDestination(request.Destination) AndAlso
        DetermineIdP(request.Issuer) Then
        ' Validate the message's signature, if present. Also validates the signing cert is allowed for signing messages from IdP
        If ValidateSignature(requestXml, True) Then
          Dim nameid As NameID = Nothing
          ' EncryptedID takes precedence; a plain NameID is only used when no encrypted one is
          ' present.
          If request.EncryptedID IsNot Nothing Then
            ' Name ID was sent encrypted - decrypt using first valid encryption cert in SP config, if available
            Dim SPcert As CertificateInformation = SPInfo.getFirstEncryptionCertificate(True)
            If SPcert IsNot Nothing Then
              Try
                nameid = request.EncryptedID.Decrypt(SPcert.Cert.PrivateKey, Nothing)
              Catch ex As ComponentSpace.SAML2.Exceptions.SAMLEncryptionException
                Globals.objDebug.Log(
                  LogLevels.ErrorsAndExceptions,
                  "BindingHandler.ProcessLogoutRequest: Error decrypting encrypted name ID: " & ex.Message
                )
                SAMLStatus.StatusCode = New Protocols.StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
                SAMLStatus.StatusMessage = New Protocols.StatusMessage("Unable to decrypt encrypted SAML logout request Name ID")
              End Try
            Else
              ' Note: This error message is sent back to the IdP - would logging that ValvoVex is not configured to accept encrypted assertions
              ' in the response message be a good idea? or could that be a security risk by exposing info about how secure our IdP interaction is?
              Globals.objDebug.Log(
                LogLevels.ErrorsAndExceptions,
                "BindingHandler.ProcessLogoutRequest: Logout request contains encrypted name ID, but no encryption cert found in Service Provider configuration"
              )
              SAMLStatus.StatusCode = New Protocols.StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
              SAMLStatus.StatusMessage = New Protocols.StatusMessage("Unable to decrypt encrypted SAML logout request Name ID: No encryption certificate found in Service Provider configuration")
            End If
          ElseIf request.NameID IsNot Nothing Then
            nameid = request.NameID
          End If

          If nameid IsNot Nothing Then
            ' Now get the requested session index attributes for this nameid
            Dim vSessionIndex As List(Of String) = New List(Of Protocols.SessionIndex)(request.SessionIndexes).ConvertAll(Of String)(
              Function(ByVal idx As Protocols.SessionIndex) idx.Index
            )
            Globals.objDebug.Log(LogLevels.LogMostlyAdminInfoDebugging,
                                 String.Format("BindingHandler.ProcessLogoutRequest: Processed logout request ok; NameID='{0}', Session indexes={1}",
                                               nameid.NameIdentifier,
                                               Globals.objUtility.ListJoin(vSessionIndex, ",")))

            ' Delete all matched sessions.  In theory we should never have more than one session at a time
            ' but to maximize compatibility with other SAML implementations, in the logout we will just be as
            ' accommodating as possible; this also has the side affect of deleting multiple html sessions if
            ' that was possible.
            Dim sessions As IEnumerable(Of String) = Globals.objEngine.SAMLFindSAMLSessions(IdPInfo.DatabaseID, nameid.NameIdentifier, vSessionIndex)
            ' An empty match still falls through to a Success status, so a logout for an unknown
            ' session is acknowledged rather than rejected.
            For Each sessionid As String In sessions
              Globals.objEngine.ErrorDescription = "Session removed by SAML Identity Provider Single Logout request"
              Globals.objEngine.sessionEngine.SessionRemove(sessionid)
            Next

            SAMLStatus.StatusCode = New Protocols.StatusCode("urn:oasis:names:tc:SAML:2.0:status:Success")
          ElseIf SAMLStatus.StatusCode Is Nothing Then
            Globals.objDebug.Log(LogLevels.ErrorsAndExceptions,
                                 "BindingHandler.ProcessLogoutRequest: No encrypted name ID or name ID found in SAML logout request")
            SAMLStatus.StatusCode = New Protocols.StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
            SAMLStatus.StatusMessage = New Protocols.StatusMessage("Unable to locate SAML session Name ID in logout request")
          End If
        Else
          ' there was a signature on this request and it was not valid
          SAMLStatus.StatusCode = New Protocols.StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
          ' Carries the text that ValidateSignature stored through SetSAMLResponseError.
          SAMLStatus.StatusMessage = New Protocols.StatusMessage(m_statusdesc)
        End If
      End If

      ' Note that at this point we produce a SAML response if the requested IDP is known.  If it was unknown, then we
      ' really should display the error message to the end user instead of producing the SAML response.
      If IdPInfo IsNot Nothing Then
        ' Find returns the first enabled endpoint with a binding we can answer on, in configuration
        ' order, or Nothing if there is none.
        Dim SingleLogoutEndpoint As EndpointInformation = IdPInfo.SingleLogoutEndpoints.Find(
          Function(ByVal endpoint As EndpointInformation) endpoint.Enabled AndAlso
            (endpoint.Binding = BindingTypes.HTTPPost OrElse endpoint.Binding = BindingTypes.HTTPRedirect)
        )
        If SingleLogoutEndpoint IsNot Nothing Then
          Dim response As New Protocols.LogoutResponse()
          response.Issuer = New Assertions.Issuer(SPInfo.EntityID)
          response.Status = SAMLStatus
          response.Destination = SingleLogoutEndpoint.EndPoint.ToString
          response.InResponseTo = request.ID
          Dim responseXML As Xml.XmlElement = response.ToXml
          ' Now, determine what to sign our response with
          Dim signingcertinfo As CertificateInformation = SPInfo.getFirstSigningCertificate(True)
          Dim signingcert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
          Dim signingkey As Security.Cryptography.AsymmetricAlgorithm = Nothing
          ' With no SP signing certificate, both values stay Nothing. POST then sends an unsigned
          ' response and Redirect gets a Nothing key.
          If signingcertinfo IsNot Nothing Then
            signingcert = signingcertinfo.Cert
            signingkey = signingcert.PrivateKey
          End If
          Dim digestalgname As String = String.Empty
          Dim sigalgname As String = String.Empty
          ' Fills digestalgname and sigalgname by reference from the certificate, so both bindings
          ' use algorithms that match the key.
          SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(signingcert, digestalgname, sigalgname)
          Select Case SingleLogoutEndpoint.Binding
            Case BindingTypes.HTTPPost
              If signingcert IsNot Nothing Then
                ' HTTP-POST carries an enveloped XML signature. HTTP-Redirect instead signs the
                ' query string, so the key is passed to SendResponse rather than signing the XML.
                Protocols.SAMLMessageSignature.Generate(responseXML, signingkey, signingcert, Nothing, digestalgname, sigalgname)
              End If
              Globals.objDebug.Log(LogLevels.LogMostlyAdminInfoDebugging,
                                   $"BindingHandler.ProcessLogoutRequest: Sending logout response with ID '{response.ID}' to IdP endpoint '{SingleLogoutEndpoint.EndPoint.ToString}' using HTTP-POST")
              HTTPPostBinding.SendResponse(Globals.MyResponse, SingleLogoutEndpoint.EndPoint.ToString, responseXML, m_relaystate)
            Case BindingTypes.HTTPRedirect
              Globals.objDebug.Log(LogLevels.LogMostlyAdminInfoDebugging,
                                   $"BindingHandler.ProcessLogoutRequest: Sending logout response with ID '{response.ID}' to IdP endpoint '{SingleLogoutEndpoint.EndPoint.ToString}' using HTTP-Redirect")
              HTTPRedirectBinding.SendResponse(Globals.MyResponse, SingleLogoutEndpoint.EndPoint.ToString, responseXML, m_relaystate, signingkey, sigalgname)
            Case Else
              Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, $"BindingHandler.ProcessLogoutRequest: Unsupported SAML logout service binding '{SingleLogoutEndpoint.Binding}'")
              Globals.MyResponse.Write($"Unsupported SAML logout service binding '{SingleLogoutEndpoint.Binding}'")
          End Select
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ProcessLogoutRequest: No enabled Single Logout endpoints found in IdP configuration")
          Globals.MyResponse.Write("Could not locate SAML Identity Provider Single Logout service endpoint to respond to")
        End If
      Else
        Globals.MyResponse.Write($"Could not determine SAML Identity Provider to respond to: {Web.HttpUtility.HtmlEncode(m_statusdesc)}")
      End If
    End Sub

    ''' <summary>
    ''' Process an incoming SAML logout response
    ''' </summary>
    ''' <param name="responseXml">Root XML element of the logout response message to process</param>
    ''' <remarks>Will cause a redirect to the main web interface</remarks>
    Protected Sub ProcessLogoutResponse(responseXml As Xml.XmlElement)
      Dim response As New Protocols.LogoutResponse(responseXml)

      ' On a destination mismatch nothing else is checked, but the method still reaches the
      ' redirect below with the error status set.
      Dim DestinationMatches As Boolean = ValidateDestination(response.Destination)

      If DestinationMatches Then
        Dim RequestID As String = response.InResponseTo
        ' The reference is deleted before the issuer and signature checks. A second response with
        ' the same InResponseTo is therefore rejected whatever the first one's outcome was.
        If Not String.IsNullOrEmpty(RequestID) AndAlso
        Globals.objEngine.SAMLMessageReferenceExists(RequestID, SAMLMessageReferenceTypes.LOGOUT_REQUEST, True) Then
          ' Verify that we are expecting this response and delete the expected response reference ID so that it can't be replayed
          Globals.objEngine.SAMLDeleteMessageReference(RequestID, SAMLMessageReferenceTypes.LOGOUT_REQUEST)
          If DetermineIdP(response.Issuer) AndAlso
          ValidateSignature(responseXml, False) Then
            ' Signature is valid
            If response.IsSuccess Then
              ' Logout was successful - nothing for us to do (has already been logged out by IdP, we don't have any other sessions to log out,
              ' so just bring the browser back to the main URL and let the ValvoVex Single Sign On take care of the rest)
              SetSAMLResponseSuccess()
            Else
              ' Logout was not successful
              Dim failmessage As New Text.StringBuilder("Code:" & response.Status.StatusCode.Code)
              If response.Status.StatusMessage IsNot Nothing Then
                failmessage.Append("; Message:" & response.Status.StatusMessage.Message)
              End If
              Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, $"BindingHandler.ProcessLogoutResponse: Logout not successful: {failmessage}")
              ' failmessage is rebuilt here, so the detail log holds only the detail elements,
              ' each on its own line, not the code and message logged above.
              If response.Status.StatusDetail IsNot Nothing Then
                failmessage = New Text.StringBuilder()
                Dim details As Xml.XmlNodeList = response.Status.StatusDetail.Details
                For i As Integer = 0 To details.Count - 1
                  failmessage.Append(Environment.NewLine & details.Item(i).OuterXml)
                Next
                Globals.objDebug.LogLarge(LogLevels.LogMostlyAdminInfoDebugging, $"BindingHandler.ProcessLogoutResponse: Response contained details:{failmessage}")
              End If
              SetSAMLResponseError($"Sign off of Identity Provider session failed: {response.Status.StatusCode.Code}")
            End If
          End If
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, $"BindingHandler.ProcessLogoutResponse: Response InResponseTo ID ({RequestID}) did not match any outstanding logout requests")
          SetSAMLResponseError("SAML logout response did not correspond to an outstanding logout request")
        End If
      End If

      ' Redirect to main page. If the relay state asks for a /translation/ (like SSO failed for xxx), put it in the URL as a query string
      Dim ReturnURL As New UriBuilder(Globals.objUtility.GetURLHuman(Globals.objUser.InstBaseURL))
      ' Example: relay state "lang=fr", after an error or success sets transaction, becomes the
      ' query "lang=fr&transaction=showstatus". With no relay state and no status set, the URL has
      ' no query.
      If m_relaystatequeryhash.Count > 0 Then
        ReturnURL.Query = m_relaystatequeryhash.ToString
      End If
      Globals.objDebug.Log(LogLevels.LogMostlyAdminInfoDebugging,
                           $"BindingHandler.ProcessLogoutResponse: Redirecting to url '{ReturnURL.Uri.ToString}'")

      ' Redirect to home url
      Globals.MyResponse.Redirect(ReturnURL.Uri.ToString)
    End Sub

    ''' <summary>
    ''' Set the description to be returned to the SAML Service Provider issuing the SAML single logout request
    ''' and tell SAML GUI the logout did not occur
    ''' </summary>
    ''' <param name="Description">Description of why the request is not being fulfilled</param>
    Protected Sub SetSAMLResponseError(Description As String)
      ' This text feeds both the SAML StatusMessage sent back to the IdP and the error page, where
      ' it is HTML-encoded. Each call overwrites the previous one, so the last failing check wins.
      m_statusdesc = Description
      Globals.objSession.SetValue("MyStatus", Globals.objUtility.MakeStatusHTML("Warning", Globals.objI11N.GetMsg(62002), "", ""))
      ' Makes the redirect target display the MyStatus session value set just above.
      m_relaystatequeryhash("transaction") = "showstatus"
    End Sub

    ''' <summary>
    ''' Tell SAML GUI the logout was successful
    ''' </summary>
    Protected Sub SetSAMLResponseSuccess()
      Globals.objSession.SetValue("MyStatus", Globals.objUtility.MakeStatusHTML("Info", Globals.objI11N.GetMsg(62001), "", ""))
      m_relaystatequeryhash("transaction") = "showstatus"
    End Sub

    ''' <summary>
    ''' Validate a SAML message signature, if present
    ''' </summary>
    ''' <param name="MessageXML">Message to validate the signature of</param>
    ''' <param name="IsRequest">True = message is a request; False = message is response</param>
    ''' <returns>True if message signature was present and valid; False if message was not signed, signature was invalid or IdP is no set in SP configuration</returns>
    Protected Overridable Function ValidateSignature(MessageXML As Xml.XmlElement, IsRequest As Boolean) As Boolean
      ' Returns True only when the message is signed and at least one enabled IdP signing
      ' certificate verifies it. Unsigned messages are always rejected. Exists stops at the first
      ' certificate that verifies.
      If Protocols.SAMLMessageSignature.IsSigned(MessageXML) Then
        If IdPInfo IsNot Nothing Then
          Dim SigningCerts As List(Of CertificateInformation) = IdPInfo.getSigningCertificates(True)
          If SigningCerts.Count > 0 Then
            If SigningCerts.Exists(Function(ByVal certinfo As CertificateInformation) Protocols.SAMLMessageSignature.Verify(MessageXML, certinfo.Cert)) Then
              Return True
            Else
              Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ValidateSignature: Unable to verify SAML logout message signature")
              SetSAMLResponseError("Unable to verify SAML logout message signature")
            End If
          Else
            Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ValidateSignature: SAML logout message is signed, but no valid signing certificate found in Identity Provider configuration")
            SetSAMLResponseError("Unable to verify SAML logout message signature: No valid signing certificate found in Identity Provider configuration")
          End If
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ValidateSignature: Unable to determine Identity Provider configuration")
          SetSAMLResponseError("Unable to verify SAML logout message signature: Unable to determine Identity Provider configuration")
        End If
      Else
        Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.ValidateSignature: SAML logout message is not signed")
        SetSAMLResponseError("SAML logout message is not signed")
      End If

      Return False
    End Function

    ''' <summary>
    ''' Checks the given SAML message destination string matches this OrgURL's SAML Single Logout endpoint URL
    ''' </summary>
    ''' <param name="MessageDestination">Destination URL from the SAML logout message to be checked</param>
    ''' <returns>True if destination matches this Single Logout endpoint</returns>
    Private Function ValidateDestination(MessageDestination As String) As Boolean
      Dim OurLogoutUrl As String = Globals.MyRequest.Url.GetLeftPart(UriPartial.Path)

      ' The comparison is case-insensitive. A Nothing destination always fails.
      If MessageDestination IsNot Nothing AndAlso MessageDestination.ToLower = OurLogoutUrl.ToLower Then
        Return True
      Else
        Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, $"BindingHandler.ValidateDestination: SAML message destination ({MessageDestination}) does not match this handler ({OurLogoutUrl})")
        SetSAMLResponseError("SAML message destination mismatch")
        Return False
      End If
    End Function

    ''' <summary>
    ''' Populates the Identity Provider info from the database and returns true if found
    ''' </summary>
    ''' <param name="MessageIssuer">Issuer value from the incoming SAML protocol message being processed</param>
    ''' <returns>True if the Identity Provider was found</returns>
    Private Function DetermineIdP(MessageIssuer As ComponentSpace.SAML2.Assertions.Issuer) As Boolean
      If MessageIssuer IsNot Nothing Then
        ' Lookup is by the issuer's entity ID. On success it sets m_idp, which the signature check
        ' and response routing depend on.
        Dim IdP As IdPInformation = Globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(MessageIssuer.NameIdentifier)
        If IdP IsNot Nothing Then
          Globals.objDebug.Log(LogLevels.LogMostlyAdminInfoDebugging, $"BindingHandler.DetermineIdP: Found IdP ID {IdP.DatabaseID} for Issuer '{MessageIssuer.NameIdentifier}'")
          m_idp = IdP
          Return True
        Else
          Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, $"BindingHandler.DetermineIdP: No SAML Identity Provider registered with entity ID '{MessageIssuer.NameIdentifier}'")
          SetSAMLResponseError($"Unrecognized SAML Identity Provider entity ID '{MessageIssuer.NameIdentifier}'")
        End If
      Else
        Globals.objDebug.Log(LogLevels.ErrorsAndExceptions, "BindingHandler.DetermineIdP: SAML message missing Issuer value")
        SetSAMLResponseError("SAML message missing Issuer value")
      End If

      Return False
    End Function

    ''' <summary>SP Info</summary>
    ''' <returns>Returns SAML Service Provider information populated for the current OrgID</returns>
    Protected ReadOnly Property SPInfo As SPInformation
      Get
        Return m_sp
      End Get
    End Property

    ''' <summary>IDP Info</summary>
    ''' <returns>Returns SAML Identity Provider information</returns>
    Protected Property IdPInfo As IdPInformation
      Get
        Return m_idp
      End Get
      Set(value As IdPInformation)
        m_idp = value
      End Set
    End Property

  End Class
End Namespace
