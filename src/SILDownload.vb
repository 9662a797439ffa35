Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' DownloadFile.aspx: the file Arg01 names, for the signed-on user. Arg02 names the download
''' (default: the file's own name; "noattach" sends it inline), Arg03 is the MIME field
''' (application/ValvoVex-Arg03). A refusal writes its own page and leaves ContainerName empty.
''' Transaction guestattachment: a guest's download of an attachment of his package.
''' </summary>
Public Class SILDownload
  Private siGlobs As SILGlobals

  Public Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmPage As Page, ByRef FileContentsBuffer As String, ByRef ContainerName As String, ByRef MimeField As String)
    Dim ErrorCode As Integer = 0
    Dim ErrorDescription As String = ""
    Dim RawContents As String = ""

    ContainerName = ""
    FileContentsBuffer = ""
    MimeField = ""
    siGlobs = New SILGlobals()
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)
    siGlobs.InitVariables(True)
    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- DownloadFile.aspx starting ------------------------")
    siGlobs.GetIncomingVariables(False)

    Dim GuestInstID As String = "", GuestAccessCode As String = ""
    If siGlobs.Transaction = "guestattachment" Then
      ' A guest's download of an attachment (Arg01) of the package his session was opened for.
      If siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, GuestInstID, GuestAccessCode) <> "Guest" Then
        ErrorCode = 2050
        ErrorDescription = siGlobs.objI11N.GetMsg(42001)
      ElseIf siGlobs.objEngine.msgEngine.MsgReadAttachmentForGuest(GuestAccessCode, siGlobs.Arg01, ContainerName, FileContentsBuffer) Then
        ContainerName = siGlobs.objUtility.CRLFClean(ContainerName, True)
        parmResponse.ContentEncoding = Text.Encoding.GetEncoding("iso-8859-1")
      Else
        ErrorCode = siGlobs.objEngine.ErrorCode
        ErrorDescription = siGlobs.objEngine.ErrorDescription
      End If
    ElseIf Not SILFilesPage.SignOnFromSession(siGlobs) Then
      ErrorCode = 2050
      ErrorDescription = siGlobs.objI11N.GetMsg(42001)
    ElseIf siGlobs.objEngine.fileEngine.FileReadRaw(siGlobs.Arg01, siGlobs.AgentBrand, siGlobs.AgentVersion, parmRequest.UserHostAddress, RawContents, False, Nothing, FileContentsBuffer, True, -1) Then
      Dim iFile As SILFile = SILFile.FromID(siGlobs, siGlobs.Arg01)
      ContainerName = siGlobs.objUtility.CRLFClean(If(siGlobs.Arg02 <> "", siGlobs.Arg02, iFile.OriginalFilename), True)
      MimeField = SILUtility.CustomClean("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-", siGlobs.Arg03)
      ' The content is a string of bytes, one character a byte: it goes out as those bytes.
      parmResponse.ContentEncoding = Text.Encoding.GetEncoding("iso-8859-1")
      siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "DownloadFile: file " & siGlobs.Arg01 & " (" & FileContentsBuffer.Length & " bytes) to " & siGlobs.objUser.Username)
    Else
      ErrorCode = siGlobs.objEngine.ErrorCode
      ErrorDescription = siGlobs.objEngine.ErrorDescription
    End If

    If ErrorCode <> 0 Then
      siGlobs.objDebug.Log(DebugLevels.dlWarning, "DownloadFile Error: " & ErrorCode & " " & ErrorDescription)
      FileContentsBuffer = ""
      siGlobs.SetHTTPToNoCaching()
      parmResponse.Write(siGlobs.objUtility.XMerge(SILUtility.MakeTag("root", SILUtility.MakeTag("ErrorCode", ErrorCode), SILUtility.MakeTag("ErrorDescription", SILUtility.XHTMLClean(ErrorDescription, True))), "downloadfileerror25.xsl"))
      Cleanup(False)
    End If
  End Sub

  Public Sub Cleanup(ByVal Complete As Boolean)
    siGlobs.CleanupVariables()
  End Sub

End Class
