Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports System.UriBuilder
Imports System.Xml
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Protocols
Imports ComponentSpace.SAML2.Metadata
Imports ComponentSpace.SAML2.Bindings
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
Imports ValvoVex.DMZ.Core.ListUtility

Namespace Authentication.Federated.SAML.SingleSignon

''' -----------------------------------------------------------------------------
''' Project	 : WebApp
''' Class	 : BindingHandler
''' <summary>
''' Abstract base class with elements shared by all of the SAML binding handlers
''' </summary>
''' -----------------------------------------------------------------------------
Public MustInherit Class BindingHandler
	Inherits OrgUrlHttpHandler

	Private m_relaystatequeryhash As NameValueCollection
	Private m_relaystatehasorg As Boolean = False

	''' <summary>
	''' Our service provider info
	''' </summary>
	Private m_sp As SPInformation

	''' <summary>
	''' The identity provider info
	''' </summary>
	Private m_idp As IdPInformation

	''' <summary>
	''' Contains the status description, if any, for the authentication status
	''' of the response
	''' </summary>
	Private m_statusdesc As String = String.Empty

	''' <summary>
	''' Provide the binding type for this handler
	''' </summary>
	MustOverride ReadOnly Property BindingType() As String

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Can this instance of this HttpHandler be reused to service other requests?
	''' </summary>
	''' <remarks>No</remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides ReadOnly Property IsReusable() As Boolean
		Get
			Return False
		End Get
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Entry point for handler
	''' </summary>
	''' -----------------------------------------------------------------------------
	Overrides Sub ProcessRequest(ByVal context As HttpContext)
		MyBase.ProcessRequest(context)

		' Initialize common values
		Globals.InitVariables(True)

		Globals.objDebug.Log(DebugLevels.dlEveryCall, "---------- SAML SSO Binding Handler starting ----------")
		Globals.objDebug.Log(DebugLevels.dlEveryCall, String.Format("Binding type: {0}", BindingType))

		' Save our host's info
		Globals.GetIncomingAgentInfo()

		' Set globals.OrgID from Url string
		Globals.GetOrgID(UrlOrgID)

		' Ensure that OrgID exists
		Globals.objUser.GetInstInfo(Integer.Parse(Globals.OrgID), True)

		' Load our service provider info
		m_sp = Globals.objEngine.orgEngine.InstGetSAMLSP()
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Track if an available and valid RelayState indicates a specific organization 
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Sub setRelayState(ByVal RelayState As String)

		If (String.IsNullOrEmpty(RelayState)) Then
			relaystate = String.Empty
		End If

		m_relaystatequeryhash = HttpUtility.ParseQueryString(RelayState)

		For Each key As String In m_relaystatequeryhash.AllKeys
			If (Not (String.IsNullOrEmpty(key))) Then
				If (InList(Of String)(key.ToLower, "instid", "orgid")) Then
					m_relaystatehasorg = True
					Exit For
				End If
			End If
		Next
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Decode and authenticate a SAML response. Make HttpSession.UserSignOn call. Does not return.
	''' </summary>
	''' <param name="responsexml">The SAML response XML to process</param>
	''' <param name="SignatureVerified">
	''' Has the signature already been verified?  This is used to avoid an extra
	''' query to a Redirect binding provider, because in this case the signature
	''' is built from elements of the query string
	''' </param>
	''' -----------------------------------------------------------------------------
	Protected Sub AuthenticateSAMLResponse(ByVal responsexml As XmlElement, Optional ByVal SignatureVerified As Boolean = False)
		Dim authenticator As IAuthenticator = Nothing

		' Get the response
		If String.IsNullOrEmpty(m_statusdesc) Then
			Dim myassertion As Object = Nothing

			If responsexml IsNot Nothing Then
				If SAMLResponse.IsValid(responsexml) Then
					' Obtain the SAML response
					Dim samlresponse As New SAMLResponse(responsexml)

					' Make sure the response is intended for this endpoint
					Dim myendpoint As String = Globals.MyRequest.Url.GetLeftPart(UriPartial.Path)
					If samlresponse.Destination Is Nothing OrElse _
					 samlresponse.Destination.ToLower = myendpoint.ToLower Then

						' Look for the InResponseTo value
						Dim responseto As String = samlresponse.InResponseTo

						If String.IsNullOrEmpty(responseto) OrElse Globals.objEngine.SAMLMessageReferenceExists(responseto, SAMLMessageReferenceTypes.LOGIN_REQUEST, True) Then
							If String.IsNullOrEmpty(responseto) Then
								Globals.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "BindingHandler.AuthenticateSAMLResponse: SAML response has no InResponseTo attribute; likely an IdP-initiated signon attempt")
							Else
								' This is a valid response; we don't need to hold on to the identifier any more
								Globals.objEngine.SAMLDeleteMessageReference(responseto, SAMLMessageReferenceTypes.LOGIN_REQUEST)
							End If

							' If we don't yet have an idp set, use the SAML response's issuer, if it has one, to find it
							If m_idp Is Nothing AndAlso samlresponse.Issuer IsNot Nothing Then
								m_idp = Globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(samlresponse.Issuer.NameIdentifier)
							End If

							' If the response contains a signature, check it. POST bindings will be dealt with here; Redirect bindings are dealt with in the HttpSession.UserSignOnSAML method
							If SAMLMessageSignature.IsSigned(responsexml) Then
								If m_idp IsNot Nothing Then
									Dim signingcerts As List(Of CertificateInformation) = m_idp.getSigningCertificates(True)
									If signingcerts.Count > 0 Then
										If signingcerts.Exists( _
										 Function(certinfo As CertificateInformation) SAMLMessageSignature.Verify(responsexml, certinfo.Cert)) Then
											SignatureVerified = True
										Else
											samlresponse = Nothing
											Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: Unable to verify SAML response signature")
											SetSAMLResponseError("Unable to verify SAML response signature")
										End If

									Else
										samlresponse = Nothing
										Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: SAML response is signed, but no valid signing certificate found in Identity Provider configuration")
										SetSAMLResponseError("Unable to verify SAML response signature: No valid signing certificate found in Identity Provider configuration")
									End If

								Else
									samlresponse = Nothing
									Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: Unable to determine Identity Provider configuration")
									SetSAMLResponseError("Unable to verify SAML response signature: Unable to determine Identity Provider configuration")
								End If
							End If

							If samlresponse IsNot Nothing Then
								' Did authentication succeed?
								If samlresponse.IsSuccess Then
									' Did we obtain at least one assertion? If so, use it
									If samlresponse.Assertions.Count > 0 Then
										myassertion = samlresponse.Assertions(0)

									Else
										Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: Response contained no assertions")
										SetSAMLResponseError("SAML response contained no assertions")
									End If

								Else
									Dim statusdesc As StringBuilder = New StringBuilder("Code:" & samlresponse.Status.StatusCode.Code)

									If samlresponse.Status.StatusMessage IsNot Nothing Then
										statusdesc.Append("; Message:" & samlresponse.Status.StatusMessage.Message)
									End If

									Globals.objDebug.Log(DebugLevels.dlComments, String.Format("BindingHandler.AuthenticateSAMLResponse: Authentication not successful: {0}", statusdesc.ToString))

									If samlresponse.Status.StatusDetail IsNot Nothing Then
										statusdesc = New StringBuilder

										Dim samldetails As XmlNodeList = samlresponse.Status.StatusDetail.Details
										For detailpos As Integer = 0 To samldetails.Count - 1
											statusdesc.Append(Environment.NewLine & samldetails.Item(detailpos).OuterXml)
										Next

										Globals.objDebug.LogLarge(DebugLevels.DebugL06VerboseVariableDump, String.Format("BindingHandler.AuthenticateSAMLResponse: Response contained details:{0}", statusdesc.ToString))
									End If

									SetSAMLResponseError("Authentication with Identity Provider failed: " & samlresponse.Status.StatusCode.Code)
								End If
							End If
						Else
							Globals.objDebug.Log(DebugLevels.dlComments, String.Format("BindingHandler.AuthenticateSAMLResponse: Response InResponseTo ID ({0}) did not match any outstanding authentication requests", responseto))
							SetSAMLResponseError("SAML response did not correspond to an outstanding authentication request")
						End If

					Else
						Globals.objDebug.Log(DebugLevels.dlComments, String.Format("BindingHandler.AuthenticateSAMLResponse: Response destination ({0}) does not match this handler ({1})", samlresponse.Destination, myendpoint))
						SetSAMLResponseError("SAML response destination mismatch")
					End If

				Else
					Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: Invalid response XML")
					SetSAMLResponseError("Invalid SAML response")
				End If

			Else
				Globals.objDebug.Log(DebugLevels.dlComments, "BindingHandler.AuthenticateSAMLResponse: Unable to parse SAML response")
				SetSAMLResponseError("Unable to parse SAML response")
			End If

			If myassertion IsNot Nothing Then
				authenticator = New SAMLAuthenticator(Globals, myassertion, m_sp, m_idp, SignatureVerified)
			Else
				authenticator = SAMLAuthenticator.MakeFailureAuthenticator(m_statusdesc)
			End If
		Else
			authenticator = SAMLAuthenticator.MakeFailureAuthenticator(m_statusdesc)
		End If

		' Anytime we process *any* SAML response whatsoever, we reset the session. This prevents session fixation attacks.

		If Globals.objUser.SignonWithAuthenticator(authenticator, True, Globals.OrgID, "", 0, -1, True, False, False) Then		' Set "IsRedirector" argument to True so we can continue conversation with browser
			If Not HttpSession.ReIssueNewSessionID() Then
				Globals.objDebug.Log(DebugLevels.dlWarning, "BindingHandler.AuthenticateSAMLResponse: failed to re-issue new session ID upon successful signon. Using old session ID instead.")
			End If
			Globals.objSession.SetValue("MyUsername", Globals.objUser.Username)

			' Set a cookie so the human page knows which initial page to show
			Globals.MyResponse.Cookies("InitialPage").Value = "samlsignon.aspx"
			Globals.MyResponse.Cookies("InitialPage").Expires = Globals.objUtility.MakeCookieExpireDate(Globals.LongTermCookieDuration)
		Else
			SetSAMLResponseError(authenticator.StatusDescription)
		End If

		' Set the orgID and redirect the browser to the human page
		Dim relaystatenew As New NameValueCollection()
		relaystatenew.Add("rd", "1")
		If Not m_relaystatehasorg Then
			relaystatenew.Add("orgid", Globals.OrgID)
		End If
		m_relaystatequeryhash.Add(relaystatenew)
		RedirectToHuman()
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Redirect the browser to the human page
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Sub RedirectToHuman()
		' Create a URL and add any query string needed
		Dim humanurl As New UriBuilder(Globals.objUtility.GetURLHuman(Globals.objUser.InstBaseURL))
		If m_relaystatequeryhash.Count > 0 Then humanurl.Query = m_relaystatequeryhash.ToString
		Globals.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, String.Format("BindingHandler.RedirectToHuman: Redirecting to url '{0}'", humanurl.Uri.ToString))
		Globals.MyResponse.Redirect(humanurl.Uri.ToString)
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Sets an error status in the session
	''' </summary>
	''' <param name="Description">The error description to log</param>
	''' <remarks>
	''' This function does NOT take a resource string id because the details come
	''' ultimately from the identity provider, in the format of the response
	''' or the configuration of the provider.  In either case, it's up to the
	''' administrators of the identity provider to comply with 2.0 standards
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Protected Sub SetSAMLResponseError(ByVal Description As String)
		m_statusdesc = Description
		SILHuman.SetWarningStatusInSession(Globals.objSession, Globals.objI11N.GetMsg(62000))
		m_relaystatequeryhash.Item("fromsignon") = "1"
		m_relaystatequeryhash.Item("transaction") = "signonfail"
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Return our service provider info (read-only)
	''' </summary>
	''' <value>A SPInformation object</value>
	''' -----------------------------------------------------------------------------
	Protected ReadOnly Property SPInfo() As SPInformation
		Get
			Return m_sp
		End Get
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Get/set identity provider info
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Property IdPInfo() As IdPInformation
		Get
			Return m_idp
		End Get
		Set(ByVal value As IdPInformation)
			m_idp = value
		End Set
	End Property
End Class
End Namespace
