' Serves file content and address-book pages for web requests. SILView.Main finds the session
' user, then either builds a client certificate (transaction usercreateclientcertreally) or
' decrypts a stored image file into an in-memory stream. It leaves the content type,
' Content-Disposition value and stream in properties for the caller to write out; on error it
' writes an exception page straight to the response instead. When the full image (Arg02 = 2) is
' served, the file is audit-logged as removed by the recipient and its new-file tokens are
' deleted. SILViewAddrBook.GetHTML checks the active session, builds an XML document and merges it
' with an XSL template into HTML.
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts

''' <summary>
''' Main must run before the read-only properties are used, because they expose the results it
''' computes; ErrorCode stays 0 unless a step fails.
''' </summary>
Public Class SILView
  Private siGlobs As SILGlobals
  Public ErrorCode As Integer
  Public ErrorDescription As String
  ''' <summary>
  ''' Defaults to JPEG, so a thumbnail request (Arg02 = 1) or a request that finds no file still
  ''' reports image/jpeg.
  ''' </summary>
  Private _ContentType As String = "image/jpeg"
  Private _HeaderContentLength As String
  Private _HeaderContentDisposition As String
  ''' <summary>
  ''' Receives the whole certificate or decrypted file in memory; the caller reads it through
  ''' MemStream after Main returns.
  ''' </summary>
  Private _MemStream As New MemoryStream()

  Public ReadOnly Property ContentType As String
    Get
      Return _ContentType
    End Get
  End Property

  Public ReadOnly Property HeaderContentLength As String
    Get
      Return _HeaderContentLength
    End Get
  End Property

  Public ReadOnly Property HeaderContentDisposition As String
    Get
      Return _HeaderContentDisposition
    End Get
  End Property

  Public ReadOnly Property MemStream As System.IO.MemoryStream
    Get
      Return _MemStream
    End Get
  End Property

  ''' <summary>
  ''' The request, response and session are handed to a fresh SILGlobals, whose parsed arguments
  ''' (Arg01 file ID, Arg02 view mode, Transaction) decide which branch runs.
  ''' </summary>
  Public Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmPage As Page)
    Dim sTmp As String
    Dim sTmp2 As String
    Dim sBrowserProduct As String = String.Empty
    Dim sBrowserVersion As String = String.Empty
    Dim sBrowserPlatform As String = String.Empty
    Dim lBrowserMajVersion As String = String.Empty
    Dim bFirefoxPre1 As Boolean
    Dim sDownloadPathAndFilename As String = String.Empty
    Dim oDFP As DataFilePath = Nothing

    siGlobs = New SILGlobals()
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)
    siGlobs.InitVariables(True)

    Dim sUsername As String
    Dim sArg01 As String
    Dim sArg02 As String
    Dim iFile As SILFile
    Dim bFileServed As Boolean = False
    Dim bytesBuf() As Byte = Nothing
    Dim BufferSize As Integer = 8192 'this is defined here so we guarantee the write buffer and read buffer are the same size as this is the current behavior of the buffering aspect of the SILClass

    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- ViewFile.aspx starting ------------------------")
    siGlobs.GetIncomingVariables(False)

    sUsername = siGlobs.objSession.GetValue("MyUsername")

    ' With no session user, the user object is switched to anonymous in the institution named by
    ' the siLockLongTermInstID cookie; sUsername itself stays empty, so the check further down
    ' still sets error 2050 with message 42001.
    If sUsername = "" Then
      Dim InstIDString As String = String.Empty
      Try
        ' A missing cookie makes this access throw; the empty Catch then leaves InstIDString
        ' empty.
        InstIDString = siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value
      Catch
      End Try
      ' Non-numeric or empty values fall back to institution 0, e.g. a cookie of "abc" gives
      ' ActAsAnonymousInInst(0).
      If Not IsNumeric(InstIDString) Or InstIDString = "" Then InstIDString = "0"
      siGlobs.objUser.ActAsAnonymousInInst(CInt(InstIDString))
    End If

    sTmp2 = "ViewFile.aspx:Main:"

    'Just in case Clients ever make this call without a parameter
    If IsNumeric(siGlobs.Arg01) Then
      sArg01 = siGlobs.Arg01
    Else
      sArg01 = "-1"
    End If

    'sArg02 is hardcoded to 1 in File Pro (because it ALWAYS views the real file)
    'but is implemented and passed from Salesforce (to control whether we view the real file or a thumbnail, for photo views)
    If IsNumeric(siGlobs.Arg02) Then
      sArg02 = siGlobs.Arg02
    Else
      sArg02 = "1"
    End If
    ' Only modes 1 (thumbnail) and 2 (real file) survive; a numeric value such as "3" is reset to
    ' "1", as a non-numeric one already was by the default above.
    If Not (sArg02 = 1 Or sArg02 = 2) Then sArg02 = "1"

    siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), sBrowserProduct, sBrowserVersion, sBrowserPlatform, lBrowserMajVersion, bFirefoxPre1)

    sTmp = sTmp2 & "Filling In User Object for Username '" & sUsername & "':"

    If Trim(sUsername) <> "" Then   'protect against thread abort error
      ' Only a return of 40 is treated as success; anything else sets error 2050 and skips all
      ' file work below.
      If siGlobs.objUser.fillInfo(sUsername, False, "", False) = 40 Then
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, sTmp & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & CStr(siGlobs.objUser.InstID))
      Else
        Me.ErrorDescription = siGlobs.objI11N.GetMsg(42000)
        Me.ErrorCode = 2050
        siGlobs.objDebug.Log(DebugLevels.dlWarning, sTmp & "ERROR: " & Me.ErrorDescription)
      End If
    Else
      Me.ErrorDescription = siGlobs.objI11N.GetMsg(42001)
      Me.ErrorCode = 2050
    End If

    If Me.ErrorCode = 0 Then
      sTmp = siGlobs.Transaction
      Select Case sTmp
        Case "usercreateclientcertreally"
          ' Setting mode 0 keeps the certificate request out of the audit and token-deletion block
          ' that follows the Select.
          sArg02 = "0"
          siGlobs.Arg02 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg02"), False)    'Certificate First Name
          siGlobs.Arg05 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg05"), False)    'Certificate Last Name
          siGlobs.Arg10 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg10"), False)    'Certificate Body
          siGlobs.Arg11 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg11"), False)    'Certifcate Organizational Unit
          siGlobs.Arg13 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg13"), False)    'Certificate State or Province
          siGlobs.Arg14 = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg14"), False)    'Certificate Country Code
          ' On success bytesBuf holds the certificate, which is copied into the memory stream and
          ' offered inline under the first-name argument plus .PFX; on failure the engine's error
          ' code and text are copied instead.
          If siGlobs.objEngine.userEngine.UserCertCreate(siGlobs.Arg06, siGlobs.Arg02, siGlobs.Arg05, siGlobs.Arg07, siGlobs.Arg10, siGlobs.Arg11, siGlobs.Arg13, siGlobs.Arg14, siGlobs.Arg09, bytesBuf, BufferSize) Then
            _ContentType = "cert"
            _HeaderContentDisposition = SILUtility.MakeContentDispositionAttachmentValue(siGlobs.objUtility.CRLFClean(SILUtility.XHTMLUnClean(siGlobs.Arg02) & ".PFX", True), "inline")
            If bytesBuf.Length > 0 Then
              siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILView MemStream.Write'ing Bytes:" & CStr(bytesBuf.Length))
              _MemStream.Write(bytesBuf, 0, bytesBuf.Length)
            End If
          Else
            Me.ErrorCode = siGlobs.objEngine.ErrorCode
            Me.ErrorDescription = siGlobs.objEngine.ErrorDescription
          End If
        Case Else
          ' When no file matches the ID no error is set, so Main ends with an empty stream and the
          ' default JPEG type.
          iFile = SILFile.FromID(siGlobs, sArg01)
          If Not iFile Is Nothing Then
            siGlobs.objEngine.fileUploadDownloadEngine.FileLocalPath(sArg01, "", "[OriginalFilename]", iFile)
            sTmp = LCase(siGlobs.objUtility.GetFileExtension(iFile.OriginalFilename))
            ' Only extensions accepted as thumbnail-capable are served; any other extension gets
            ' error 2060.
            If siGlobs.objEngine.fileEngine.FileIsValidThumbnailExt(sTmp) Then
              ' The permission check runs against the user's current folder; the data file path
              ' read later is taken from oDFP after this call.
              If siGlobs.objEngine.fileUploadDownloadEngine.CheckOKToDownload(sArg01, siGlobs.objUser.FolderState.GetCurrent(), sDownloadPathAndFilename, oDFP) Then
                If sArg02 = 1 Then
                  'This code looks for the .t file and if found uses that. If not found, returns an error.
                  If iFile.Thumbnail = "1" Then
                    ' The thumbnail sits beside the stored file with a trailing t, e.g. a stored
                    ' name of "abc" is read as "abct".
                    oDFP = New DataFilePath(oDFP.Folder, oDFP.FileName & "t")  'append "t"
                  Else
                    'If sArg02 is 1 but there is not a .t file, we won't return the real file (b/c there is no need to)
                    'instead of returning a "no thumbnail available" image we will simply not return a thumbnail, to avoid confusion
                    'this typically only happens when a user uploads an original file >10mb (the thumbnailing does not occur during that upload).  To get the thumbail to be created, user must open and save the file, which will complete the "put" of the file and thus create the .t file
                    Me.ErrorCode = 4200
                    Me.ErrorDescription = siGlobs.objI11N.GetMsg(42002)
                  End If
                End If
                If Me.ErrorCode = 0 Then
                  ' Mode 2 maps the lowercase extension to its image MIME type, and an extension
                  ' not listed keeps the JPEG default; mode 1 always sends JPEG.
                  If sArg02 = 2 Then
                    Select Case sTmp
                      Case "gif"
                        _ContentType = "image/gif"
                      Case "jpeg", "jpg"
                        _ContentType = "image/jpeg"
                      Case "png"
                        _ContentType = "image/png"
                      Case "tif", "tiff"
                        _ContentType = "image/tiff"
                      Case "bmp"
                        _ContentType = "image/bmp"
                    End Select
                    _HeaderContentDisposition = SILUtility.MakeContentDispositionAttachmentValue(siGlobs.objUtility.CRLFClean(iFile.OriginalFilename, True), "inline")
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILView ContentLength:" & CStr(iFile.FileSize))
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILView ContentDisposition:inline; filename=""" & iFile.OriginalFilename & """")
                  Else
                    _ContentType = "image/jpeg"
                  End If
                  siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILView ContentType:" & _ContentType)
                  ' The stored file is decrypted and copied in full into the memory stream, so the
                  ' whole file is held in memory before the caller sends it.
                  Using fileToDecrypt As Cryptography.Contracts.EncryptedStream = Core.Cryptography.Encryption.OpenFileForDecryption(oDFP, siGlobs.FileSystemFactory.Create())
                    fileToDecrypt.CopyTo(_MemStream)
                  End Using
                  ' This flag, together with mode 2 and no error, is what triggers the audit block
                  ' below.
                  bFileServed = True

                End If
              Else
                Me.ErrorCode = siGlobs.objEngine.ErrorCode
                Me.ErrorDescription = siGlobs.objEngine.ErrorDescription
              End If
            Else
              Me.ErrorCode = 2060
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(42003)
            End If
          End If
      End Select
    End If

    ' Only a served full file is logged as removed by the recipient and has its new-file tokens
    ' deleted; thumbnail views leave both untouched.
    If sArg02 = 2 AndAlso Me.ErrorCode = 0 AndAlso bFileServed Then
      Dim fldr As SILFolder = siGlobs.objUser.FolderState.GetCurrent()

      'Determine what folder in the inbox the file resides in
      Dim fldrFunctional As SILFolder = siGlobs.objEngine.folderEngine.FolderGetFunctional(fldr)

      'Start audit stuff here for deleting the file.
      Dim sFunctionalFldrPath As String = String.Empty
      Dim sFldrPath As String = String.Empty
      Dim sFilename As String = String.Empty
      Dim sFilenameOrig As String = String.Empty
      Dim sOrigInstID As String = String.Empty
      Dim strFolderID As String = String.Empty
      Dim strFunctionalFolderID As String = String.Empty

      ' The file's original name and institution are read back so the audit entry can be filled
      ' in.
      siGlobs.objEngine.fileEngine.FileGetFields(sArg01, "OriginalFilename", sFilenameOrig, "InstID", sOrigInstID)
      If Not (fldr Is Nothing Or fldrFunctional Is Nothing) Then
        strFunctionalFolderID = fldrFunctional.ID.ToString()
        strFolderID = fldr.ID.ToString()

        ' Folder paths and the filename go into the audit entry only when the user's institution
        ' matches the file's; otherwise the entry carries just the folder IDs, and it carries
        ' empty IDs as well if either folder is missing.
        If siGlobs.objUser.InstID = CDbl(sOrigInstID) Then
          sFunctionalFldrPath = fldrFunctional.Path
          sFilename = sFilenameOrig
          sFldrPath = fldr.Path
        End If

      End If

      siGlobs.objEngine.LogAuditNormal(AuditLogActions.File.RemovedByRecipient, strFunctionalFolderID, sFunctionalFldrPath, sArg01, sFilename, "", "", "", "", "", "", "", 0, strFolderID, sFldrPath)


      siGlobs.objEngine.fileEngine.FileDeleteNewFileTokens(sArg01, "", siGlobs.objUser.Username)

    End If


    ' On any error the exception page is written directly to the response, prefixed with message
    ' 42005; the properties still hold whatever was set before the failure.
    If Me.ErrorCode <> 0 Then
      Dim sErr As String = siGlobs.objI11N.GetMsg(42005) & " " & Me.ErrorDescription
      siGlobs.objDebug.Log(DebugLevels.dlWarning, "SILView Error:" & sErr)
      siGlobs.MyResponse.Write(siGlobs.objUtility.MakeExceptionPage(New Exception(sErr), ".."))
    End If
    siGlobs.CleanupVariables()
    Exit Sub
  End Sub

End Class
'===============================================================================
Public Class SILViewAddrBook
  Private m_globs As SILGlobals

  ''' <summary>
  ''' Builds the address book page: once the session user is verified, an XML root holding page
  ''' standards, the user's identity and an Owner element from Arg01 is merged with
  ''' viewaddrbookmain.xsl.
  ''' </summary>
  Public Function GetHTML(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState) As String
    Dim sPageHTML As String = String.Empty
    Dim sMainArgs As String = String.Empty
    Dim sLangCode As String = String.Empty
    Try
      m_globs = New SILGlobals()
      m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
      m_globs.InitVariables(True)
      m_globs.objUtility.XSLPath = SystemSettings.XSLPathRoot
      m_globs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- viewaddrbook.aspx starting ------------------------")
      m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Session ID: " & m_globs.objSession.SessionId)

      m_globs.GetOrgID("")
      sLangCode = m_globs.GetLangCode()   'InSIL Page
      ' An empty language code leaves the current language in place.
      If sLangCode <> String.Empty Then m_globs.objI11N.SetLang(sLangCode)
      m_globs.GetIncomingVariables(False)

      ' The user name comes from checking the session's MyUsername against its session ID; an
      ' empty result or the Anonymous user is rejected with error 2050.
      Dim sUsername As String = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"), m_globs.objSession.SessionId, "", "")

      If sUsername = String.Empty Or sUsername = "Anonymous" Then
        Throw New SILException(2050, m_globs.objI11N.GetMsg(42001))
      End If

      If m_globs.objUser.fillInfo(sUsername, False, "", False) <> 40 Then
        Throw New SILException(2050, m_globs.objI11N.GetMsg(42000))
      End If

      sMainArgs = SILUtility.MakeTag("root", MakeStandards(), m_globs.objUser.XMLIdentity(""), SILUtility.MakeTag("Owner", m_globs.Arg01))

      sPageHTML = m_globs.objUtility.XMerge(sMainArgs, "viewaddrbookmain.xsl")
    Catch ex As ThreadAbortException
      m_globs.CleanupVariables()
    Catch ex As SILException
      ' A SILException's description becomes the returned page text.
      sPageHTML = ex.ErrorDescription
    Catch ex As Exception
      'Internal error
      m_globs.objDebug.LogException("SILViewAddrBook.GetHTML", ex)
    End Try
    m_globs.CleanupVariables()

    ' No-cache and security headers are set on every path that reaches here, including the error
    ' paths.
    m_globs.SetHTTPToNoCaching()
    m_globs.SetHTTPSecurityHeaders()

    ' Every occurrence of the character formed by these two UTF-8 bytes is replaced with the
    ' &nbsp; entity in the returned HTML.
    Return sPageHTML.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {194, 160}), "&nbsp;")

  End Function

  ''' <summary>
  ''' Returns the Target, Browser, BrowserVersion and LocalDoc tags placed first inside the root
  ''' element.
  ''' </summary>
  Private Function MakeStandards() As String
    Dim sTmp As String

    ' Target is the current path plus a random r value, e.g. /viewaddrbook.aspx?r=12345, so each
    ' render points at a different URL.
    sTmp = SILUtility.MakeTag(
          "Target", String.Format("{0}?r={1}", m_globs.MyRequest.ServerVariables.Get("PATH_INFO"), m_globs.objCrypt.MakeRandomInt(Int32.MaxValue).ToString()))
    sTmp = sTmp & SILUtility.MakeTag("Browser", m_globs.AgentBrand)
    sTmp = sTmp & SILUtility.MakeTag("BrowserVersion", m_globs.AgentVersion)
    ' LocalDoc is read from the registry, with "0" passed as the default.
    sTmp = sTmp & SILUtility.MakeTag("LocalDoc", RegUtility.GetSILRegValueDef("LocalDoc", "0"))

    Return sTmp
  End Function

End Class
