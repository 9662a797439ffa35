Imports ComponentSpace.SAML2.Bindings

Namespace Authentication.Federated.SAML.SingleLogout

  ''' <summary>Single logout over HTTP-POST (web.config: */saml-slo-post.ashx): an identity provider's LogoutRequest, or its LogoutResponse to ours.</summary>
  Public Class HTTPPostBindingHandler
    Inherits BindingHandler

    Public Overrides ReadOnly Property BindingType As String
      Get
        Return "HTTP-POST"
      End Get
    End Property

    ''' <summary>
    ''' The base handler's processing runs first; then the message is read, the relay state stored,
    ''' the message handled and the globals cleaned up, in that order.
    ''' </summary>
    Public Overrides Sub ProcessRequest(context As HttpContext)
      MyBase.ProcessRequest(context)
      Dim messageXml As XmlElement = Nothing
      Dim relayState As String = Nothing
      ' Stays True when reading fails, so an unreadable message goes on as a request with
      ' messageXml Nothing.
      Dim isRequest As Boolean = True
      Try
        ' The return value is taken as whether the message is a LogoutRequest rather than a
        ' LogoutResponse; only malformed input is caught and logged, and other exceptions leave
        ' the method.
        isRequest = HTTPPostBinding.ReceiveMessage(context.Request, messageXml, relayState)
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException
        Globals.objDebug.Log(ClassLib.DebugLevels.dlComments, "HTTPPostBindingHandler: unreadable SAML message: " & ex.Message)
      End Try
      setRelayState(relayState)
      ProcessLogoutMessage(messageXml, isRequest)
      Globals.CleanupVariables()
    End Sub
  End Class

  ''' <summary>Single logout over HTTP-Redirect (web.config: */saml-slo-redirect.ashx); the message's signature is on the query string.</summary>
  Public Class HTTPRedirectBindingHandler
    Inherits BindingHandler

    Public Overrides ReadOnly Property BindingType As String
      Get
        Return "HTTP-Redirect"
      End Get
    End Property

    Public Overrides Sub ProcessRequest(context As HttpContext)
      MyBase.ProcessRequest(context)
      Dim messageXml As XmlElement = Nothing
      Dim relayState As String = Nothing
      Dim isRequest As Boolean = True
      Try
        ' HTTP-Redirect messages travel DEFLATE-compressed on the query string, so a damaged one
        ' can also raise InvalidDataException.
        isRequest = HTTPRedirectBinding.ReceiveMessage(context.Request, messageXml, relayState)
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is IO.InvalidDataException
        Globals.objDebug.Log(ClassLib.DebugLevels.dlComments, "HTTPRedirectBindingHandler: unreadable SAML message: " & ex.Message)
      End Try
      setRelayState(relayState)
      ProcessLogoutMessage(messageXml, isRequest)
      Globals.CleanupVariables()
    End Sub

    ''' <summary>
    ''' The signature is checked on the query string, not in MessageXML: an unsigned message fails
    ''' at once, otherwise it passes when any of the identity provider's signing certificates
    ''' verifies it, and each failure sets a response error before returning False.
    ''' </summary>
    Protected Overrides Function ValidateSignature(MessageXML As XmlElement, IsRequest As Boolean) As Boolean
      If Not HTTPRedirectBinding.IsSigned(Globals.MyRequest) Then
        SetSAMLResponseError("SAML logout message is not signed")
      ElseIf IdPInfo.getSigningCertificates(True).Exists(Function(c) HTTPRedirectBinding.VerifySignature(Globals.MyRequest, c.Cert.PublicKey.Key)) Then
        Return True
      Else
        SetSAMLResponseError("Unable to verify SAML logout message signature")
      End If
      Return False
    End Function
  End Class

End Namespace
