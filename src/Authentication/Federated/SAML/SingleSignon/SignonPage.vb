Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ValvoVex.DMZ.Core
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Profiles.SSOBrowser
Imports ComponentSpace.SAML2.Protocols
Imports ComponentSpace.SAML2.Assertions
Imports System.Xml
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.UI
Imports System.Text

Namespace Authentication.Federated.SAML.SingleSignon

''' <summary>
''' Signs a user on through SAML. With one enabled IdP, or a known requested one, it sends an
''' AuthnRequest and ends the response. With several and no match it renders an IdP chooser. With
''' none it sends the user to the human sign-on page.
''' </summary>
Public Class SignonPage
	Inherits Page

	' Parses ValvoVex DMZ query string and preserves it to pass to application
	'   Set in Page_Load (so IdP selection page also gets it in relay state)
	'   Used also by RedirectToHuman() subroutine if needed
	Private m_relaystatequeryhash As NameValueCollection

	Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		'
		' Don't redirect to error for invalid path whose file part contains a path separator
		' For example, the following is an absolute URL to a non-existent 
		' file in the parent directory of the one containing this file:
		'	samlsignon.aspx/../test/myfile.txt
		'
		' This makes XSite popup test a bit easier for QA.  They used to have to
		' add the following string manually:
		'	popuptest.aspx/../test/xssspopuptestframes.aspx?url=http%3A%2f%2F+%2fclick-me
		'
		' In this case the ASP.NET static file path handler for extensions that do not correspond to
		' a configured script map in IIS, will show an error page complaining about the nonexistent file
		' with any path it may contain.  So we must test the extension ourselves here and if it's
		' not samlsignon.aspx, then redirect to the error page ourselves.
		'
		' This is just for the convenience of our testers while testing.  But IIS URL Rewriting could
		' possibly also rewrite pages with any path or extension.  So the development team needs to keep in 
		' mind not to rely on extension-based restrictions for protecting system pages.  For example,
		' we should not put any files in the web_files directory that we don't want users to access by
		' any path that begins similarly to a page in web_files.
		'
		If SILUtility.RedirectIfPathInfo( _
			Request, Response, _
			Context.ApplicationInstance) = True Then 'redirected to error page
			Exit Sub
		End If

		' Collect current query string for us to pass through to SAML provider.
		' We add to this the ID of the IdP from which we receive the SAML
		' response so that we can know which one was chosen without
		' relying upon the SAML response message (for security).
		m_relaystatequeryhash = HttpUtility.ParseQueryString(Request.QueryString.ToString)

		' Init our globals, utility classes, etc.
		Dim objGlobals As New SILGlobals
		objGlobals.InitGlobals(Request, Response, Session, Application)
		objGlobals.InitVariables(True)		 'let's get started!
		objGlobals.objUtility.XSLPath = SystemSettings.XSLPathRoot
		objGlobals.objDebug.Log(SILDebug.DebugLevel.RecordSAMLMessages, "---------------------- samlsignon.aspx starting ------------------------")
		'
		' Clear existing session state automatically if we get a request for this page because if we've been
		' called with a particular authtype specified, we don't want to continue
		' operating under any old state that may have been established using another
		' authtype.
		'
		If String.IsNullOrEmpty(objGlobals.objSession.GetValue("MyUsername")) = False AndAlso _
		 String.IsNullOrEmpty(objGlobals.objSession.GetValue("MyPermission")) = False Then
			objGlobals.objDebug.Log(SILDebug.DebugLevel.Low, "Found existing authenticated session; clearing for SAML signon....")
			objGlobals.objSession.Clear()
		End If
		' This runs after any old session has been cleared above, so incoming values are read into
		' a fresh session.
		objGlobals.GetIncomingVariables(True)
		'Get organization information from hostname first
		objGlobals.GetOrgID("")
		' Act as the anonymous user so we have rights to see whether SAML is configured or not in given org
		objGlobals.objUser.ActAsAnonymousInInst(Integer.Parse(objGlobals.OrgID))
		If objGlobals.objUtility.CookiesContains(objGlobals.MyResponse.Cookies, "ASP.NET_SessionId") Then
			Dim cookie As HttpCookie = objGlobals.MyResponse.Cookies.Item("ASP.NET_SessionId")
			cookie.HttpOnly = True	'trouble with machines that use applets support HttpOnly: redoing for security
			cookie.Secure = True		'ValvoVex is entirely https, so we can us Secure flag
		End If
		' Get langCode from URL if it's there
		Dim strLangCode As String = objGlobals.GetLangCode()
		' An empty code keeps the language already set up by the globals.
		If strLangCode <> "" Then objGlobals.objI11N.SetLang(strLangCode)

		' Check cookie and query string (eventually also database) for IdP's ID.
		' If the query string value conflicts with the cookie value, the query string value
		' takes priority (after being verified).  query string values are expected to come from WebSSO.
		Dim requestIdPID As String = String.Empty
		' True means the chosen IdP ID should be written back to the SAMLIdPID cookie once an IdP
		' is matched.
		Dim requestIdPIDIsInCookie As Boolean = False
		' The cookie is read first so that a query string idpid found below overrides it.
		If Array.IndexOf(Request.Cookies.AllKeys, "SAMLIdPID") >= 0 Then
			requestIdPID = Request.Cookies("SAMLIdPID").Value
			requestIdPIDIsInCookie = True
			objGlobals.objDebug.Log(SILDebug.DebugLevel.Detail, String.Format("Found IdP ID {0} in persistent cookie", requestIdPID))
		End If
		Dim idpidQS As String = Request.QueryString("idpid")
		If Not String.IsNullOrEmpty(idpidQS) Then
			' The query string value goes through CustomClean with a digit character set before it
			' replaces any cookie value.
			requestIdPID = SILUtility.CustomClean("0123456789", idpidQS)
			' idpidstore=1 asks for a query string ID to be kept in the cookie as well.
			If Request.QueryString("idpidstore") = "1" Then requestIdPIDIsInCookie = True
			objGlobals.objDebug.Log(SILDebug.DebugLevel.Detail, String.Format("Found IdP ID {0} in query string", requestIdPID))
			' We don't need these anymore once we've read them, so remove them from our list
			m_relaystatequeryhash.Remove("idpid")
			m_relaystatequeryhash.Remove("idpidstore")
		End If

		' Get a list of SAML entities
		Dim samlEntities As List(Of EntityInformation) = objGlobals.objEngine.orgEngine.InstGetSAMLEntities(True, True)

		' Load SP from list
		Dim spInfo As SPInformation = samlEntities.Find( _
		 Function(ByVal entity As EntityInformation) _
		  TypeOf entity Is SPInformation)

		' Load IdPs from list
		Dim idpList As List(Of IdPInformation) = samlEntities.FindAll(
			Function(ByVal entity As EntityInformation) TypeOf entity Is IdPInformation).ConvertAll(
			Function(ByVal entity As EntityInformation) DirectCast(entity, IdPInformation))

		If idpList.Count > 0 Then	   ' if there are providers configured
			Dim idpinfo As IdPInformation = Nothing

			' With a single IdP, any cookie or query string ID is ignored.
			If idpList.Count = 1 Then	 ' there's only one IdP, don't even bother the user
				idpinfo = idpList(0)
			ElseIf Not String.IsNullOrEmpty(requestIdPID) Then
				' In theory, we should check that "requestIdPID" is in idpList
				idpinfo = idpList.Find(Function(ByVal idp As IdPInformation) idp.DatabaseID.Equals(requestIdPID))
			End If

			' An ID that matches no configured IdP leaves idpinfo Nothing, and the chooser page
			' below is shown.
			If idpinfo IsNot Nothing Then      ' enough hashing, let's get you authenticated....
				objGlobals.objDebug.Log(SILDebug.DebugLevel.Detail, "Using Identity Provider ID: " & idpinfo.DatabaseID)
				If requestIdPIDIsInCookie = True Then
					' Writing the cookie on every use restarts its long-term expiry.
					Response.Cookies("SAMLIdPID").Value = requestIdPID		' create/update cookie for idp ID for next time
					Response.Cookies("SAMLIdPID").Expires = objGlobals.objUtility.MakeCookieExpireDate(objGlobals.LongTermCookieDuration)
				End If
				' The first enabled single sign-on endpoint, in list order, is the one used. With none,
				' the user falls back to the regular sign-on page.
				Dim ssoEndpoint As EndpointInformation = idpinfo.SingleSignonEndpoints.Find(
					Function(ByVal endpoint As EndpointInformation) endpoint.Enabled)
				If ssoEndpoint Is Nothing Then
					objGlobals.CleanupVariables()
					RedirectToHuman()
				End If

				Dim authRequest As New ComponentSpace.SAML2.Protocols.AuthnRequest()
				authRequest.Issuer = New ComponentSpace.SAML2.Assertions.Issuer(spInfo.EntityID)
				authRequest.Destination = ssoEndpoint.EndPoint.ToString()
				Dim authRequestXmlElmt As XmlElement = authRequest.ToXml()

				' Without an SP signing certificate, both values stay Nothing, and the HTTP-POST
				' request goes out unsigned.
				Dim cert As CertificateInformation = spInfo.getFirstSigningCertificate(True)
				Dim algoCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
				Dim algoPrivKey As System.Security.Cryptography.AsymmetricAlgorithm = Nothing
				If cert IsNot Nothing Then
					algoCert = cert.Cert
					algoPrivKey = algoCert.PrivateKey
				End If

				' Save out the state before sending it to the IdP.
				' Assume we always send an AuthnRequest message, which produces a Response message in return.
				objGlobals.objEngine.SAMLSaveMessageReference(authRequest.ID, SAMLMessageReferenceTypes.LOGIN_REQUEST, DateTime.MinValue)

				'
				' Use the certificate to specify the digital signature algorithms.
				'
				Dim Digest_HashAlgorithmAsXMLString As String = String.Empty
				Dim Signature_HashAlgorithmAsXMLString As String = String.Empty
				' Both algorithm strings are out parameters. The digest one is used only by the
				' POST signature; the signature one is used by both bindings.
				SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(algoCert, _
					Digest_HashAlgorithmAsXMLString, _
					Signature_HashAlgorithmAsXMLString)	   'Out params

				' Under HTTP-POST the signature is embedded in the XML. Under HTTP-Redirect the
				' library is given the key and algorithm, and the SAML redirect binding signs the
				' query string instead.
				Select Case ssoEndpoint.Binding
					Case BindingTypes.HTTPPost
						If algoCert IsNot Nothing Then
							' The issuer, when specifed in the AuthnRequest message, must match the certificate subject
							SAMLMessageSignature.Generate(authRequestXmlElmt, algoPrivKey, algoCert, Nothing,
							 Digest_HashAlgorithmAsXMLString, Signature_HashAlgorithmAsXMLString)
						End If
						objGlobals.objDebug.Log(SILDebug.DebugLevel.Detail,
						 String.Format("Sending SAML authentication request with ID '{0}' to IdP endpoint '{1}' using HTTP-POST", authRequest.ID, ssoEndpoint.EndPoint.ToString()))
						' The relay state is the original query string minus idpid and idpidstore,
						' and it comes back with the IdP's response.
						SSOBrowser.ServiceProvider.SendAuthnRequestByHTTPPost(New HttpResponseWrapper(Response),
						  ssoEndpoint.EndPoint.ToString(), authRequestXmlElmt, m_relaystatequeryhash.ToString())
					Case BindingTypes.HTTPRedirect
						objGlobals.objDebug.Log(SILDebug.DebugLevel.Detail,
						 String.Format("Sending SAML authentication request with ID '{0}' to IdP endpoint '{1}' using HTTP-Redirect", authRequest.ID, ssoEndpoint.EndPoint.ToString()))
						SSOBrowser.ServiceProvider.SendAuthnRequestByHTTPRedirect(New HttpResponseWrapper(Response),
						  ssoEndpoint.EndPoint.ToString(), authRequestXmlElmt, m_relaystatequeryhash.ToString(),
						  algoPrivKey, Signature_HashAlgorithmAsXMLString)
					Case Else
						objGlobals.objDebug.Log(SILDebug.DebugLevel.Medium,
						   String.Format("Unknown SSO endpoint binding type {0}; redirecting to human interface", ssoEndpoint.Binding))
						' Response.Redirect(url) ends the response itself, so the cleanup below is
						' not reached on this path.
						RedirectToHuman()
				End Select

				' Cleanup must come before Response.End, which aborts the rest of the request.
				objGlobals.CleanupVariables()
				Response.End()
				Exit Sub
			End If

			' No quick and easy way to figure out our IdP ID; go ask user to select
			Dim xd As New XmlDocument()
			Dim sb As New StringBuilder()
			Dim strUserXML As String = objGlobals.objUser.XMLIdentity("")
			sb.Append(strUserXML)
			SILUtility.MakeTag(sb, "Browser", objGlobals.AgentBrand)
			SILUtility.MakeTag(sb, "BrowserVersion", objGlobals.AgentVersion)
			' The header HTML is rendered separately and stored as CDATA, so the outer XML doesn't
			' have to parse it as markup.
			Dim tmpstr As String = objGlobals.objUtility.XMerge(SILUtility.MakeTag("root",
			   strUserXML, SILUtility.MakeTag("ForceNoSkipRepetitiveNavigation", "1")), "tabsanon25.xsl")
			SILUtility.MakeCDataTag(sb, "Header", tmpstr)

			For Each idpEntry As IdPInformation In idpList
				sb.Append(idpEntry.ToXML(xd, False).OuterXml)
			Next

			' We re-send the current http query string back to the IdP
			Dim queryHash As SILDictionary(Of String, String) = objGlobals.MakeQueryDict(Integer.MaxValue)
			For Each key As String In queryHash.Keys
				SILUtility.MakeTag(sb, "QueryParam",
				 SILUtility.MakeTag("Name", SILUtility.XHTMLClean(key)),
				 SILUtility.MakeTag("Value", SILUtility.XHTMLClean(queryHash(key))))
			Next
			SILUtility.WrapWithTag(sb, "root")

			tmpstr = objGlobals.objUtility.XMerge(sb.ToString, "samlsignonchooseidp.xsl")
			objGlobals.CleanupVariables()
			' The chooser page must not be cached, because it depends on the org and on the query
			' parameters.
			objGlobals.SetHTTPToNoCaching()
			objGlobals.SetHTTPSecurityHeaders()
			Response.Write(tmpstr.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {&HC2, &HA0}), "&nbsp;"))
			Response.End()
			Exit Sub
		End If

		objGlobals.objDebug.Log(SILDebug.DebugLevel.Medium,
		  "No SAML Identity Providers configured in this org, redirecting to human interface")
		' With no IdP configured, the user falls back to the regular sign-on page.
		RedirectToHuman()     ' error, gotta give the user something
		objGlobals.CleanupVariables()
	End Sub

	' Redirect to appropriate human page to avoid loop (in this routine)
	Private Sub RedirectToHuman()
		' Client-certificate requests get humancc.aspx, and all others get human.aspx.
		Dim strRedirectToPage As String = IIf(Request.ClientCertificate.IsPresent, "humancc.aspx", "human.aspx")
		'Set cookie with our choice of page so it gets used next time around
		'(this is particularly important for the dedicatedsslport scenario where
		'application redirects to secure HTTPS port, but it's still preferable
		'in other scenarios for cases where no client certificate is submitted)
		Response.Cookies("InitialPage").Value = strRedirectToPage

		' The remaining query parameters travel on to the sign-on page.
		Dim strRedirectURL As String = strRedirectToPage & "?" & m_relaystatequeryhash.ToString()
		Response.Redirect(strRedirectURL)
	End Sub

End Class

End Namespace
