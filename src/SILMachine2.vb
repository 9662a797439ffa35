Imports System.IO
Imports System.Web.SessionState
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Cryptography

''' <summary>
''' machine2.aspx: the upload interface of the machine transactions, for the signed-on session,
''' behind machine.aspx's licence check (3400 without a licence).
''' Transaction "fileupload": the posted file (multipart) goes into folder Arg01, Arg02 is its
''' comment; the reply is machine.aspx's siLockResponse with the new file ID as payload.
''' </summary>
Public Class SILMachine2
  Private siGlobs As SILGlobals
  Private ErrorCode As Integer
  Private ErrorDescription As String = ""

  Public Sub Machine2Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplication As HttpApplicationState)
    Dim Payload As String = ""
    Dim ErrText As String = Nothing
    siGlobs = New SILGlobals()
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplication)
    siGlobs.InitVariables(True)
    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- machine2.aspx starting ------------------------")
    siGlobs.GetIncomingMachineVariables()
    Try
      If Not SILFilesPage.SignOnFromSession(siGlobs) Then
        SetError(2050, siGlobs.objI11N.GetMsg(42001))
      ElseIf Not siGlobs.objUtility.FeatureIsValid(SILMachine.LicensedFeature(siGlobs), ErrText) Then
        ' ProcessXMLRequest's licence check (SILMachine.Transactions.vb)
        SetError(3400, siGlobs.objI11N.GetMsg(60004, ErrText))
      Else
        Select Case LCase(siGlobs.Transaction)
          Case "fileupload"
            Payload = FileUpload()
          Case Else
            SetError(100, siGlobs.objI11N.GetMsg(42010, siGlobs.Transaction))
        End Select
      End If
    Catch ex As Exception
      siGlobs.objDebug.LogException("machine2.aspx", ex)
      SetError(2700, ex.Message)
      Payload = ""
    Finally
      siGlobs.CleanupVariables()
    End Try

    siGlobs.SetHTTPToNoCaching()
    parmResponse.ContentType = "text/xml"
    parmResponse.Write("<?xml version=""1.0"" encoding=""utf-8""?><siLockResponse>" &
      SILUtility.MakeTag("ErrorCode", ErrorCode) & SILUtility.MakeTag("ErrorDescription", SILUtility.XHTMLClean(ErrorDescription, True)) &
      If(ErrorCode = 0, SILUtility.MakeTag("Payload", Payload), "") & "</siLockResponse>")
  End Sub

  Private Sub SetError(code As Integer, description As String)
    ErrorCode = code
    ErrorDescription = description
  End Sub

  ''' <summary>
  ''' Stores the posted file in folder Arg01 and audits the upload (File.Upload, also when it
  ''' fails), as AS2Receiver does; returns the new file ID ("" on error).
  ''' </summary>
  Private Function FileUpload() As String
    ' A browser's empty file field (no name, no bytes) is no file either.
    If siGlobs.MyRequest.Files.Count = 0 OrElse (siGlobs.MyRequest.Files(0).FileName = "" AndAlso siGlobs.MyRequest.Files(0).ContentLength = 0) Then
      SetError(2850, siGlobs.objI11N.GetMsg(42011))
      Return ""
    End If
    Dim posted As HttpPostedFile = siGlobs.MyRequest.Files(0)
    Dim fileName As String = Path.GetFileName(posted.FileName.Replace("\", "/"))
    Dim newFileID As Integer
    Dim dfp As DataFilePath = Nothing
    Dim upload As FileUploadDownloadEngine = siGlobs.objEngine.fileUploadDownloadEngine
    If upload.FileStartOfUpload(siGlobs.Arg01, siGlobs.AgentBrand, siGlobs.AgentVersion, 1, 0, fileName, posted.ContentLength, "", siGlobs.MyRequest.UserHostAddress, newFileID, siGlobs.Arg02, dfp, Nothing) = 40 Then
      Using stored As Stream = Encryption.OpenFileForEncryption(dfp, siGlobs.FileSystemFactory.Create())
        posted.InputStream.CopyTo(stored)
      End Using
      If upload.FileEndUploadGood(newFileID, siGlobs.Arg01, posted.ContentLength, "", fileName, "", "", False, 0, "", "", "", "", False, False) <> 40 Then
        SetError(siGlobs.objEngine.ErrorCode, siGlobs.objEngine.ErrorDescription)
      End If
    Else
      SetError(siGlobs.objEngine.ErrorCode, siGlobs.objEngine.ErrorDescription)
    End If
    Dim folder As SILFolder = SILFolder.FromID(siGlobs, siGlobs.Arg01)
    siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Upload, CStr(siGlobs.objUser.InstID), siGlobs.objUser.Username, siGlobs.Arg01, If(folder Is Nothing, "", folder.Path),
      If(newFileID = 0, "", CStr(newFileID)), fileName, "", "", siGlobs.objUser.IPAddress, ErrorCode, "", "", "", "", ErrorDescription, "", "", "", posted.ContentLength, "", "", "", "")
    If ErrorCode <> 0 Then Return ""
    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "machine2: uploaded file " & newFileID & " (" & fileName & ", " & posted.ContentLength & " bytes) into folder " & siGlobs.Arg01)
    Return CStr(newFileID)
  End Function

End Class
