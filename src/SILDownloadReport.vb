' Authenticates the session user, checks report permission and the CSRF token, then builds either
' an XML report export or a report run, leaving the outcome in the public fields. Main reports
' problems only through ErrorCode and ErrorDescription and never throws for them, so the caller
' reads those fields afterwards. The caller then uses ReportContent, GetCleanedReportFilename and
' ContentType to write the download.
Imports SILClassLib = ValvoVex.DMZ.ClassLib

Public Class SILDownloadReport

  ''' <summary>
  ''' Zero means no failure so far; the CSRF check and the report step run only while it stays zero.
  ''' </summary>
  Public ErrorCode As Integer = 0
  Public ErrorDescription As String
  Public OutputFormat As ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats
  Public ReportContent As String
  Private ReportFilename As String
  ''' <summary>
  ''' ReportFilename can come straight from the request's Arg02, so it goes through CRLFClean before
  ''' the caller uses it.
  ''' </summary>
  Public Function GetCleanedReportFilename(ByRef siGlobs As SILClassLib.SILGlobals) As String
    Return siGlobs.objUtility.CRLFClean(ReportFilename)
  End Function
	Public Sub Main(ByRef siGlobs As SILClassLib.SILGlobals, ByRef parmRequest As System.Web.HttpRequest,
									ByRef parmResponse As System.Web.HttpResponse,
									ByRef parmSession As System.Web.SessionState.HttpSessionState,
									ByRef parmPage As System.Web.UI.Page)

		Dim strUsername As String = String.Empty
		Dim strBrowserType As String = String.Empty
		Dim strBrowserVersion As String = String.Empty
		Dim strBrowserPlatform As String = String.Empty
		Dim strBrowserMajorVersion As String = String.Empty
		Dim strLogPrefix As String = "SILDownloadReport:Main:"
		
		'Instantiate new Globals object
		siGlobs = New SILClassLib.SILGlobals
		' siGlobs is ByRef, so the caller gets the fresh globals object created on the line above.
		siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)
		siGlobs.objDebug.Log(SILClassLib.DebugLevels.DebugL05VerboseFlowTrace, "------------- DownloadReport.aspx starting -------------")
		
		'Initialize variables
		siGlobs.InitVariables()
		siGlobs.GetIncomingVariables()
		
		'set username
		strUsername = siGlobs.objSession.GetValue("MyUsername")
		If strUsername = "" Then
			'the good news is, that InstID 0 => Anonymous user.
			Dim instID As Integer
			' A missing cookie or a non-numeric value throws here and is swallowed, leaving instID
			' at its default of 0.
			Try
				instID = Convert.ToInt32(siGlobs.MyRequest.Cookies.Item("siLockLongTermInstID").Value)
			Catch
			End Try
			siGlobs.objUser.ActAsAnonymousInInst(instID)
		End If

		'get client's browser type and version
		siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), strBrowserType, strBrowserVersion, strBrowserPlatform, strBrowserMajorVersion, False)
		Dim strLogPhrase As String = strLogPrefix & "Filling In User Object for Username '" & strUsername & "':"

		' strUsername is never reassigned after the anonymous fallback, so a request without a
		' session username still ends with 2050 here.
		If Trim(strUsername) = "" Then
			'hmmm... no username?
			ErrorDescription = siGlobs.objI11N.GetMsg(42001)
			ErrorCode = 2050
		Else
			'MyUser is used to make sure that user is allowed to run transaction
			If siGlobs.objUser.fillInfo(strUsername) = 40 Then
				siGlobs.objDebug.Log(SILClassLib.DebugLevels.DebugL06VerboseVariableDump, strLogPhrase & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & siGlobs.objUser.InstID)
				If (Not siGlobs.objUser.IsOrgAdminOrHigher()) Then
					ErrorCode = 2020
					ErrorDescription = "You are not allowed to view or run reports."
				End If
			Else
				ErrorDescription = siGlobs.objI11N.GetMsg(42000)
				ErrorCode = 2050
				siGlobs.objDebug.Log(SILClassLib.DebugLevels.dlWarning, strLogPhrase & "ERROR: " & ErrorDescription)
			End If
		End If
		
		If ErrorCode = 0 Then
			'Validate Csrf Token to prevent fraudulent request coming from Different domain
			If siGlobs.objUtility.GetCT() <> siGlobs.CsrfTokenIncoming Then
				siGlobs.objDebug.Log(SILClassLib.DebugLevels.DebugL05VerboseFlowTrace, strLogPhrase & "Invalid CsrfToken value; will not run the transaction.")
				ErrorDescription = siGlobs.objI11N.GetMsg(20271)
				' Without security, any ValvoVex DMZ user (GA or AC) can request a transaction listing.
				ErrorCode = 2050
			Else
				Select Case siGlobs.Transaction
					Case "reportexport"
						OutputFormat = ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats.xml
						ReportContent = siGlobs.objEngine.reportEngine.ReportMakeExport(siGlobs.Arg01)
						' For example, an empty Arg02 makes the download name ReportExport.xml.
						ReportFilename = siGlobs.Arg02
						If ReportFilename = "" Then
							ReportFilename = "ReportExport.xml"
						End If
						' An empty result counts as failure, and the engine's own error code and
						' text are copied.
						If ReportContent = "" Then
							ErrorCode = siGlobs.objEngine.ErrorCode
							ErrorDescription = siGlobs.objEngine.ErrorDescription
						End If
					Case Else
					Dim InstCodes As String = String.Empty
					' In this branch OutputFormat and ReportFilename are set only through this
					' call, so the caller's ContentType and filename depend on what ReportRun
					' leaves in them.
					ReportContent = siGlobs.objEngine.reportEngine.ReportRun(siGlobs.Arg01, OutputFormat, InstCodes, ReportFilename)
					If ReportContent = "" Then
						ErrorCode = siGlobs.objEngine.ErrorCode
						ErrorDescription = siGlobs.objEngine.ErrorDescription
					End If
				End Select ''siGlobs.Transaction
			End If
		End If

		'Clean up variables
		siGlobs.CleanupVariables()
	End Sub 'Main

	''' <summary>
	''' Call this after Main, since OutputFormat is set there. For example, csv gives text/csv, and
	''' any format not listed gives text/plain.
	''' </summary>
	Public Function ContentType() As String
		Select Case OutputFormat
			Case ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats.csv
				ContentType = "text/csv"
			Case ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats.xml
				ContentType = "text/xml"
			Case ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats.html, ValvoVex.DMZ.Reports.ReportBase.ReportOutputFormats.xhtml
				ContentType = "text/html"
			Case Else
				ContentType = "text/plain"
		End Select
	End Function

End Class
