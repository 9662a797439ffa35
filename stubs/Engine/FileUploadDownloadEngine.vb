' STAND-IN for the product's back-end engine: its upload and download engine
' (SILEngine.fileUploadDownloadEngine). Uploads become rows of the files table and encrypted files
' of the file store (files/<InstID>/<FolderID>/<FileID>, the thumbnail of an image as <FileID>t);
' downloads need the read right on the file's folder (SILUser.MayXF) and are audited with their
' size (File.Download; an upload's caller audits it, as AS2Receiver does).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_fileUploadDownloadEngine As FileUploadDownloadEngine
    Public ReadOnly Property fileUploadDownloadEngine As FileUploadDownloadEngine
      Get
        If m_fileUploadDownloadEngine Is Nothing Then m_fileUploadDownloadEngine = New FileUploadDownloadEngine(Me, siGlobs)
        Return m_fileUploadDownloadEngine
      End Get
    End Property
  End Class

  Partial Public Class FileUploadDownloadEngine

    Inherits SubEngine

    ''' <summary>Images larger than this get no thumbnail when they are uploaded.</summary>
    Private Const ThumbnailMaxSource As Long = 10 * 1024 * 1024
    Private Const ThumbnailSize As Integer = 120

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Private Overloads Function Fail(code As Integer, description As String, result As Integer) As Integer
      MyBase.Fail(code, description)
      Return result
    End Function

    ''' <summary>
    ''' Starts an upload into a folder: checks the write right (web-post and AS2 folders take
    ''' anyone's posts), adds the file's row and gives its ID and where to store it. 40 = started.
    ''' </summary>
    Public Function FileStartOfUpload(folderID As String, agentBrand As String, agentVersion As String, uploadType As Integer, access As Integer, fileName As String, sizeAllocated As Long, header As String, ip As String, ByRef fileID As Integer, description As String, ByRef dfp As DataFilePath, folder As SILFolder) As Integer
      Parent.ClearError()
      If folder Is Nothing Then folder = SILFolder.FromID(siGlobs, folderID)
      If folder Is Nothing Then Return Fail(2850, "The folder " & folderID & " does not exist.", 20)
      Select Case folder.FolderType
        Case 19, 28, 119
        Case Else
          If Not siGlobs.objUser.MayXF(folder, "write") Then Return Fail(2020, "You do not have permission to upload files to this folder.", 20)
      End Select
      fileID = CInt(siGlobs.objWrap.Insert("INSERT INTO files (InstID, FolderID, OriginalFilename, FileSize, Comment, UploadUsername, UploadAgentBrand, UploadAgentVersion, UploadIP, UploadStamp) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, NOW())",
        folder.InstID, folder.ID, If(fileName, ""), sizeAllocated, If(description, ""), siGlobs.objUser.Username, If(agentBrand, ""), If(agentVersion, ""), If(ip, "")))
      dfp = New DataFilePath(folder.InstID, folder.ID, CStr(fileID))
      Return 40
    End Function

    ''' <summary>
    ''' Completes an upload whose content is stored: the file gets its size and name, a thumbnail
    ''' when it is an image, and is new to every other user who may read the folder; an AS2 message
    ''' gets the receipt it asks for. 40 = done.
    ''' </summary>
    Public Function FileEndUploadGood(fileID As Integer, folderID As String, fileSize As Long, hash As String, fileName As String, header As String, s7 As String, b8 As Boolean, n9 As Integer, s10 As String, s11 As String, s12 As String, s13 As String, b14 As Boolean, b15 As Boolean) As Integer
      Parent.ClearError()
      If siGlobs.objWrap.Execute("UPDATE files SET FileSize=@p0, OriginalFilename=@p1, UploadComplete=1 WHERE ID=@p2", fileSize, If(fileName, ""), fileID) = 0 Then
        Return Fail(2850, "The file " & fileID & " does not exist.", 30)
      End If
      Dim file As SILFile = SILFile.FromID(siGlobs, CStr(fileID))
      MakeThumbnail(file)
      Dim folder As SILFolder = SILFolder.FromID(siGlobs, CStr(file.FolderID))
      Dim readers As New List(Of String)
      If folder.Owner <> "" Then readers.Add(folder.Owner)
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT Username FROM folderperms WHERE FolderID=@p0 AND Username<>'' AND (Permission & @p1)<>0 UNION " &
          "SELECT g.Username FROM folderperms p JOIN groupmembers g ON g.GroupID=p.GroupID WHERE p.FolderID=@p0 AND p.Username='' AND (p.Permission & @p1)<>0", folder.ID, 1 << 20).Rows
        readers.Add(CStr(row("Username")))
      Next
      For Each reader As String In readers.Distinct(StringComparer.OrdinalIgnoreCase)
        If Not String.Equals(reader, siGlobs.objUser.Username, StringComparison.OrdinalIgnoreCase) Then
          siGlobs.objWrap.Execute("INSERT IGNORE INTO newfiletokens (FileID, Username) VALUES (@p0, @p1)", fileID, reader)
        End If
      Next
      If folder.FolderType = 28 Then SendAS2Receipt(file)
      Return 40
    End Function

    Private Sub MakeThumbnail(file As SILFile)
      If Not Parent.fileEngine.FileIsValidThumbnailExt(siGlobs.objUtility.GetFileExtension(file.OriginalFilename)) OrElse file.FileSize > ThumbnailMaxSource Then Return
      Dim fs As IFileSystem = siGlobs.FileSystemFactory.Create()
      Dim dfp As New DataFilePath(file.InstID, file.FolderID, CStr(file.ID))
      Try
        Using source As New MemoryStream(StoredBytes(dfp))
          Using picture As Image = Image.FromStream(source)
            Dim scale As Double = Math.Min(1.0, ThumbnailSize / Math.Max(picture.Width, picture.Height))
            Using thumb As New Bitmap(Math.Max(1, CInt(picture.Width * scale)), Math.Max(1, CInt(picture.Height * scale)))
              Using g As Graphics = Graphics.FromImage(thumb)
                g.Clear(Color.White)
                g.DrawImage(picture, 0, 0, thumb.Width, thumb.Height)
              End Using
              Using target As Stream = Encryption.OpenFileForEncryption(New DataFilePath(dfp.Folder, dfp.FileName & "t"), fs)
                thumb.Save(target, ImageFormat.Jpeg)
              End Using
            End Using
          End Using
        End Using
        siGlobs.objWrap.Execute("UPDATE files SET Thumbnail=1 WHERE ID=@p0", file.ID)
      Catch ex As Exception
        siGlobs.objDebug.Log(30, "No thumbnail for file " & file.ID & ": " & ex.Message)
      End Try
    End Sub

    ''' <summary>
    ''' Whether the current user may download the file (the read right on its folder); gives
    ''' where it is stored. On refusal the engine's error is set.
    ''' </summary>
    Public Function CheckOKToDownload(fileID As String, currentFolder As SILFolder, ByRef pathAndName As String, ByRef dfp As DataFilePath) As Boolean
      Parent.ClearError()
      Dim file As SILFile = SILFile.FromID(siGlobs, fileID)
      If file Is Nothing Then
        Fail(2850, "The file " & fileID & " does not exist.", 0)
        Return False
      End If
      If Not siGlobs.objUser.MayXF(SILFolder.FromID(siGlobs, CStr(file.FolderID)), "read") Then
        Fail(2020, "You do not have permission to download this file.", 0)
        Return False
      End If
      dfp = New DataFilePath(file.InstID, file.FolderID, CStr(file.ID))
      pathAndName = dfp.Folder & "/" & dfp.FileName
      Return True
    End Function

    ''' <summary>The plain content of a file the current user may download, or Nothing.</summary>
    Friend Function ReadStoredFile(fileID As String) As Byte()
      Dim dfp As DataFilePath = Nothing
      If Not CheckOKToDownload(fileID, Nothing, "", dfp) Then Return Nothing
      Dim content As Byte() = StoredBytes(dfp)
      Dim file As SILFile = SILFile.FromID(siGlobs, fileID)
      Dim folder As SILFolder = SILFolder.FromID(siGlobs, CStr(file.FolderID))
      Parent.LogAuditLong(AuditLogActions.File.Download, CStr(file.InstID), siGlobs.objUser.Username, CStr(folder.ID), folder.Path, CStr(file.ID), file.OriginalFilename, "", "",
                          siGlobs.objUser.IPAddress, 0, "", "", "", "", "", "", "", "", file.FileSize, "", "", "", "")
      Return content
    End Function

    ''' <summary>The plain content of a file of the store.</summary>
    Private Function StoredBytes(dfp As DataFilePath) As Byte()
      Using content As New MemoryStream()
        Using stored As Stream = Encryption.OpenFileForDecryption(dfp, siGlobs.FileSystemFactory.Create())
          stored.CopyTo(content)
        End Using
        Return content.ToArray()
      End Using
    End Function

    ''' <summary>
    ''' Where the file goes on the client: the format with [OriginalFilename] and [FileID] filled
    ''' in, under the given folder; also loads the file into file. "" when there is no such file.
    ''' </summary>
    Public Function FileLocalPath(fileID As String, localFolder As String, format As String, ByRef file As SILFile) As String
      Dim loaded As SILFile = SILFile.FromID(siGlobs, fileID)
      If loaded Is Nothing Then Return ""
      If file IsNot Nothing Then file.RepopGivenFile(siGlobs, fileID) Else file = loaded
      If String.IsNullOrEmpty(format) Then format = "[OriginalFilename]"
      Dim name As String = format.Replace("[OriginalFilename]", loaded.OriginalFilename).Replace("[FileID]", fileID)
      If String.IsNullOrEmpty(localFolder) Then Return name
      Return Path.Combine(localFolder, name)
    End Function

  End Class

End Namespace
