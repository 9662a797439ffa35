' STAND-IN for the product's back-end engine: its file engine (SILEngine.fileEngine), on the files
' and newfiletokens tables, with the content kept encrypted in the file store under the data
' folder (Core.Cryptography.Encryption).
Imports System.IO
Imports System.Text.RegularExpressions
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Core.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_fileEngine As FileEngine
    Public ReadOnly Property fileEngine As FileEngine
      Get
        If m_fileEngine Is Nothing Then m_fileEngine = New FileEngine(Me, siGlobs)
        Return m_fileEngine
      End Get
    End Property
  End Class

  Partial Public Class FileEngine

    Inherits SubEngine

    ''' <summary>Strings of bytes, one character a byte, as the callers hand file content on.</summary>
    Friend Shared ReadOnly ByteChars As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Public Function FileIsValidThumbnailExt(ext As String) As Boolean
      Select Case LCase(ext)
        Case "gif", "jpeg", "jpg", "png", "tif", "tiff", "bmp"
          Return True
      End Select
      Return False
    End Function

    ''' <summary>Reads up to two columns of a file's row ("" when there is no such file).</summary>
    Public Sub FileGetFields(fileID As String, field1 As String, ByRef value1 As String, Optional field2 As String = "", Optional ByRef value2 As String = "")
      value1 = ""
      value2 = ""
      If Not IsNumeric(fileID) Then Return
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT * FROM files WHERE ID=@p0", CLng(fileID))
      If rows.Rows.Count = 0 Then Return
      If rows.Columns.Contains(field1) Then value1 = SILDBWrap.MakeNonNull(rows.Rows(0)(field1), "")
      If field2 <> "" AndAlso rows.Columns.Contains(field2) Then value2 = SILDBWrap.MakeNonNull(rows.Rows(0)(field2), "")
    End Sub

    ''' <summary>The file is no longer new to the user.</summary>
    Public Sub FileDeleteNewFileTokens(fileID As String, folderID As String, username As String)
      If Not IsNumeric(fileID) Then Return
      siGlobs.objWrap.Execute("DELETE FROM newfiletokens WHERE FileID=@p0 AND Username=@p1", CLng(fileID), username)
    End Sub

    ''' <summary>How many files are new to the current user.</summary>
    Public Function FileCountNew() As Integer
      Return CInt(siGlobs.objWrap.Scalar("SELECT COUNT(*) FROM newfiletokens t JOIN files f ON f.ID=t.FileID WHERE t.Username=@p0 AND f.Deleted=0 AND f.UploadComplete=1", siGlobs.objUser.Username))
    End Function

    ''' <summary>Stores a buffer (text) as a new file of the folder, with its audit entry; 40 on success.</summary>
    Public Function FileSaveBuffer(folderID As Integer, agentBrand As String, agentVersion As String, uploadType As String, access As String, comment As String, fileSize As Long, originalFilename As String, ip As String, buffer As String, ByRef newFileID As Integer, Optional unused1 As Boolean = False, Optional unused2 As Boolean = False) As Integer
      Dim result As Integer = StoreBuffer(folderID, agentBrand, agentVersion, uploadType, access, comment, originalFilename, ip, buffer, newFileID)
      Dim folderPath As String = CStr(siGlobs.objWrap.Scalar("SELECT FolderPath FROM folders WHERE ID=@p0", folderID))
      Parent.LogAuditLong(AuditLogActions.File.Upload, CStr(siGlobs.objUser.InstID), siGlobs.objUser.Username, CStr(folderID), folderPath, CStr(newFileID), originalFilename, "", "", ip,
                          If(result = 40, 0, Parent.ErrorCode), "", "", "", "", If(result = 40, "", Parent.ErrorDescription), "", "", "", fileSize, "", "", "", "")
      Return result
    End Function

    Private Function StoreBuffer(folderID As Integer, agentBrand As String, agentVersion As String, uploadType As String, access As String, comment As String, originalFilename As String, ip As String, buffer As String, ByRef newFileID As Integer) As Integer
      Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(buffer, ""))
      Dim dfp As DataFilePath = Nothing
      Dim upload As FileUploadDownloadEngine = Parent.fileUploadDownloadEngine
      Dim result As Integer = upload.FileStartOfUpload(CStr(folderID), agentBrand, agentVersion, CInt(Val(uploadType)), CInt(Val(access)), originalFilename, bytes.Length, "", ip, newFileID, comment, dfp, Nothing)
      If result <> 40 Then Return result
      Try
        Using stored As Stream = Encryption.OpenFileForEncryption(dfp, siGlobs.FileSystemFactory.Create())
          stored.Write(bytes, 0, bytes.Length)
        End Using
      Catch ex As Exception
        Parent.ErrorCode = 2700
        Parent.ErrorDescription = ex.Message
        Return 30
      End Try
      If String.IsNullOrEmpty(originalFilename) Then originalFilename = newFileID & ".xml" ' a buffer given no name downloads under its ID
      Return upload.FileEndUploadGood(newFileID, CStr(folderID), bytes.Length, "", originalFilename, "", "", False, 0, "", "", "", "", False, False)
    End Function

    ''' <summary>
    ''' Reads a file the current user may download: raw gets its bytes (one character a byte);
    ''' contents the same, or with makeDOSText its text (in the given encoding) with CR LF line ends.
    ''' </summary>
    Public Function FileReadRaw(fileID As String, agentBrand As String, agentVersion As String, ip As String, ByRef raw As String, makeDOSText As Boolean, encoding As Text.Encoding, ByRef contents As String, Optional includeChildren As Boolean = True, Optional unused As Integer = -1) As Boolean
      Dim bytes As Byte() = Parent.fileUploadDownloadEngine.ReadStoredFile(fileID)
      If bytes Is Nothing Then Return False
      raw = ByteChars.GetString(bytes)
      If makeDOSText Then
        If encoding Is Nothing Then encoding = Text.Encoding.UTF8
        contents = ByteChars.GetString(encoding.GetBytes(Regex.Replace(encoding.GetString(bytes), "\r?\n", vbCrLf)))
      Else
        contents = raw
      End If
      FileDeleteNewFileTokens(fileID, "", siGlobs.objUser.Username)
      Return True
    End Function

  End Class

End Namespace
