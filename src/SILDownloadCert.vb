Imports ValvoVex.DMZ.Contracts
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.WebApp.ErrorHandling
Imports ValvoVex.DMZ.Cryptography.Contracts
Imports ValvoVex.DMZ.ClassLib

''' <summary>Handles the download of different types of certificate binary data.</summary>
''' <remarks>Caller must provide the hash ID of the target certificate.
'''   This utility can be used to download the service provider certs, or
'''   any other cert that may be needed.</remarks>
Public Class SILDownloadCert
	''' <summary>
	''' Set on every call to Main; the Finally block cleans it up after the request has ended,
	''' whether it succeeded or failed.
	''' </summary>
	Private m_globs As ValvoVex.DMZ.ClassLib.SILGlobals

	''' <summary>
	''' Writes one certificate as a .cer download for an org admin or higher. Every SILException is
	''' turned into an HTTP 403 response.
	''' </summary>
	Public Sub Main(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState)
		Dim strCulture As String = String.Empty
		Dim strSessionOrgID As String
		' Stays 0 unless the engine call changes it, and then the file is named Cert.cer.
		Dim intCertType As Integer
		
		Try
			' Instantiate new Globals object
			' Gets all the objects we've come to know and love
			m_globs = New ValvoVex.DMZ.ClassLib.SILGlobals
			m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
			
			'Initialize variables
			m_globs.InitVariables()
			
			'Set XSL Path and get culture
			m_globs.objUtility.XSLPath = ValvoVex.DMZ.Core.SystemSettings.XSLPathRoot
			
			m_globs.objDebug.Log(DebugLevels.DebugL05VerboseFlowTrace, "---------------------- DownloadCert.aspx starting ------------------------")
			m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "" & "Session ID: " & m_globs.objSession.SessionId)
			
			'set strSessionOrgID to the user's OrgID
			strSessionOrgID = m_globs.GetOrgID()
			
			' An empty code keeps the default language, so later GetMsg texts use that language.
			strCulture = m_globs.GetLangCode()
			If strCulture <> String.Empty Then
				m_globs.objI11N.SetLang(strCulture)
			End If
			
			'after we have strLangCode, we have m_globs.objI11N set to that language
			m_globs.GetIncomingVariables()
			
			'Check if user has active logon session
			Dim strUsername As String
			strUsername = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"), m_globs.objSession.SessionId)
			' An empty username or "Anonymous" means there is no named logged-in user, so the
			' request fails with 2050.
			If strUsername = String.Empty Or strUsername = "Anonymous" Then
				Throw New ValvoVex.DMZ.ClassLib.SILException(2050, m_globs.objI11N.GetMsg(42001))
			End If
			
			'Fill in MyUser
			If m_globs.objUser.fillInfo(strUsername) <> 40 Then
				Throw New ValvoVex.DMZ.ClassLib.SILException(2050, m_globs.objI11N.GetMsg(42000))
			End If
			
			If (Not m_globs.objUser.IsOrgAdminOrHigher()) Then
				Throw New ValvoVex.DMZ.ClassLib.SILException(2020, m_globs.objI11N.GetMsg(50014))
			End If
			
			'' We are authorized at this point.
			
			'Get Entire cert from engine
			Dim x509EntireCert As System.Security.Cryptography.X509Certificates.X509Certificate2
			x509EntireCert = m_globs.objEngine.orgEngine.InstGetEntireCert(m_globs.Arg01, intCertType)
			
			'Bail if we have no Cert
			If (x509EntireCert Is Nothing) Then
				' The engine's own error code and text become the 403 status description.
				Throw New ValvoVex.DMZ.ClassLib.SILException(m_globs.objEngine.ErrorCode, m_globs.objEngine.ErrorDescription)
			End If
			
			' X509ContentType.Cert exports only the public certificate (DER), never the private
			' key.
			Dim arrCertData As Byte() = x509EntireCert.Export(System.Security.Cryptography.X509Certificates.X509ContentType.Cert)
			Dim strCertFriendlyName As String
			'Set Cert friendly name
			Select Case intCertType
				Case 10
					' For example, InstID 7 gives Org7_ServiceProvider_SigningCert.cer.
					strCertFriendlyName = String.Format("Org{0}_ServiceProvider_SigningCert", m_globs.objUser.InstID)
				Case 11
					strCertFriendlyName = String.Format("Org{0}_ServiceProvider_EncryptionCert", m_globs.objUser.InstID)
				Case Else
					strCertFriendlyName = "Cert"
			End Select
			
			' Headers are set before BinaryWrite so they go out with the body.
			m_globs.SetHTTPToNoCaching()
			''Add any other important attributes after this line and before response is written to
			m_globs.SetHTTPSecurityHeaders()
			
			'Set response type to .cer file
			m_globs.MyResponse.ContentType = "application/pkix-cert"
			m_globs.MyResponse.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}.cer""", strCertFriendlyName))
			m_globs.MyResponse.BinaryWrite(arrCertData)
			
			m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, String.Format("DownloadCert: Wrote {0} bytes for filename '{1}.cer'", arrCertData.Length, strCertFriendlyName))
		Catch ex As ValvoVex.DMZ.ClassLib.SILException
			'grind exceptions into HTTP response errors
			m_globs.MyResponse.StatusCode = 403
			' Only SILException is mapped here. Other exceptions pass on, but the Finally block
			' still runs.
			m_globs.MyResponse.StatusDescription = ex.Message
		Finally
			m_globs.CleanupVariables()
		End Try
		
	End Sub
End Class
