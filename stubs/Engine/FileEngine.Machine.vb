' STAND-IN (part of the engine stand-in, see SILEngine.vb): the fileEngine members behind
' machine.aspx's file transactions, on the files table and the encrypted file store.
Imports System.IO
Imports System.IO.Compression
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Core.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FileEngine

    Private Function Folders() As FolderEngine
      Return Parent.folderEngine
    End Function

    ''' <summary>The file, when it is in the caller's organisation and the caller holds the right on its folder.</summary>
    Private Function FileWithRight(fileID As String, right As String, ByRef folder As SILFolder) As SILFile
      Dim file As SILFile = SILFile.FromID(siGlobs, fileID)
      If file IsNot Nothing Then folder = Folders().FolderByID(file.FolderID)
      If file Is Nothing OrElse folder Is Nothing Then
        Fail(2058, "File " & fileID & " was not found.")
        Return Nothing
      End If
      If Not siGlobs.objUser.MayXF(folder, right) Then
        Fail(2020, "You may not " & right & " in folder " & folder.Path & ".")
        Return Nothing
      End If
      Return file
    End Function

    Private Function StorePath(instID As Integer, folderID As Integer, fileID As Integer, Optional suffix As String = "") As DataFilePath
      Return New DataFilePath(instID, folderID, fileID & suffix)
    End Function

    Private Function ReadStored(fileID As Integer) As Byte()
      Return Parent.fileUploadDownloadEngine.ReadStoredFile(CStr(fileID))
    End Function

    Private Sub CopyStored(from As DataFilePath, [to] As DataFilePath)
      Dim store As IFileSystem = siGlobs.FileSystemFactory.Create()
      If Not store.Exists(from) Then Return
      Using source As Stream = Encryption.OpenFileForDecryption(from, store), target As Stream = Encryption.OpenFileForEncryption([to], store)
        source.CopyTo(target)
      End Using
    End Sub

    ''' <summary>Marks the file deleted and takes its content (and thumbnail) out of the store.</summary>
    Friend Sub RemoveFile(fileID As Integer)
      Dim row As DataTable = siGlobs.objWrap.Query("SELECT InstID, FolderID FROM files WHERE ID=@p0", fileID)
      If row.Rows.Count = 0 Then Return
      Dim store As IFileSystem = siGlobs.FileSystemFactory.Create()
      store.Delete(StorePath(CInt(row.Rows(0)(0)), CInt(row.Rows(0)(1)), fileID))
      store.Delete(StorePath(CInt(row.Rows(0)(0)), CInt(row.Rows(0)(1)), fileID, "t"))
      siGlobs.objWrap.Execute("UPDATE files SET Deleted=1 WHERE ID=@p0", fileID)
      siGlobs.objWrap.Execute("DELETE FROM newfiletokens WHERE FileID=@p0", fileID)
    End Sub

    Public Function FileAddComment(fileID As String, comment As String, b As Boolean) As Boolean
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "write", folder)
      If file Is Nothing Then Return False
      siGlobs.objWrap.Execute("UPDATE files SET Comment=@p0 WHERE ID=@p1", comment, file.ID)
      Return True
    End Function

    ''' <summary>Copies the file into the target folder (under a new name when one is given); the copy's ID as text, "0" on failure.</summary>
    Public Function FileCopy(fileID As String, folderID As Integer, pathHash As String, newName As String, s4 As String, Optional b1 As Boolean = True, Optional b2 As Boolean = False, Optional s As String = "") As String
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "read", folder)
      Dim target As SILFolder = If(file Is Nothing, Nothing, Folders().CheckedFolder(folderID, pathHash))
      If target Is Nothing OrElse Not MayWrite(target) Then Return "0"
      Dim newID As Integer = CInt(siGlobs.objWrap.Insert("INSERT INTO files (InstID, FolderID, OriginalFilename, FileSize, Comment, UploadUsername, UploadAgentBrand, UploadAgentVersion, UploadIP, UploadStamp, UploadComplete, Thumbnail, MiscBitField) " &
        "SELECT InstID, @p0, @p1, FileSize, Comment, @p2, UploadAgentBrand, UploadAgentVersion, UploadIP, NOW(), 1, Thumbnail, MiscBitField FROM files WHERE ID=@p3",
        target.ID, If(String.IsNullOrEmpty(newName), file.OriginalFilename, newName), siGlobs.objUser.Username, file.ID))
      CopyStored(StorePath(file.InstID, file.FolderID, file.ID), StorePath(target.InstID, target.ID, newID))
      CopyStored(StorePath(file.InstID, file.FolderID, file.ID, "t"), StorePath(target.InstID, target.ID, newID, "t"))
      Return CStr(newID)
    End Function

    Private Function MayWrite(target As SILFolder) As Boolean
      If siGlobs.objUser.MayXF(target, "write") Then Return True
      Return Fail(2020, "You may not write in folder " & target.Path & ".")
    End Function

    ''' <summary>Moves the file into the target folder, renamed when a new name is given.</summary>
    Public Function FileMove(fileID As String, folderID As Integer, pathHash As String, newName As String, s4 As String) As Boolean
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "delete", folder)
      Dim target As SILFolder = If(file Is Nothing, Nothing, Folders().CheckedFolder(folderID, pathHash))
      If target Is Nothing OrElse Not MayWrite(target) Then Return False
      If target.ID <> file.FolderID Then
        Dim store As IFileSystem = siGlobs.FileSystemFactory.Create()
        For Each suffix As String In {"", "t"}
          CopyStored(StorePath(file.InstID, file.FolderID, file.ID, suffix), StorePath(target.InstID, target.ID, file.ID, suffix))
          store.Delete(StorePath(file.InstID, file.FolderID, file.ID, suffix))
        Next
      End If
      siGlobs.objWrap.Execute("UPDATE files SET FolderID=@p0, OriginalFilename=@p1 WHERE ID=@p2", target.ID, If(String.IsNullOrEmpty(newName), file.OriginalFilename, newName), file.ID)
      Return True
    End Function

    ''' <summary>Deletes the file; with a folder ID (and path hash), only when the file is in that folder.</summary>
    Public Function FileDelete(fileID As String, folderID As String, pathHash As String, b1 As Boolean, b2 As Boolean) As Boolean
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "delete", folder)
      If file Is Nothing Then Return False
      If CStr(file.FolderID) <> folderID OrElse Folders().CheckedFolder(folderID, pathHash) Is Nothing Then Return Fail(2058, "File " & fileID & " is not in folder " & folderID & ".")
      RemoveFile(file.ID)
      Return True
    End Function

    Public Function FileDelete(fileID As String, b1 As Boolean, b2 As Boolean) As Boolean
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "delete", folder)
      If file Is Nothing Then Return False
      RemoveFile(file.ID)
      Return True
    End Function

    Public Function FileRename(fileID As String, folderID As String, pathHash As String, newName As String, n As Integer, x As Object) As Boolean
      Dim folder As SILFolder = Nothing
      Dim file As SILFile = FileWithRight(fileID, "write", folder)
      If file Is Nothing Then Return False
      If folderID <> "" AndAlso (CStr(file.FolderID) <> folderID OrElse Folders().CheckedFolder(folderID, pathHash) Is Nothing) Then Return Fail(2058, "File " & fileID & " is not in folder " & folderID & ".")
      newName = If(newName, "").Trim()
      If newName = "" OrElse newName.IndexOfAny("/\".ToCharArray()) >= 0 Then Return Fail(2850, "'" & newName & "' is not a file name.")
      siGlobs.objWrap.Execute("UPDATE files SET OriginalFilename=@p0 WHERE ID=@p1", newName, file.ID)
      Return True
    End Function

    ''' <summary>The ID of the file at "folder path/name" in the caller's organisation, "" when none.</summary>
    Public Function FilePathToID(path As String) As String
      Dim full As String = FolderEngine.NormalizePath(path)
      Dim slash As Integer = full.LastIndexOf("/"c)
      Dim folder As SILFolder = Folders().FolderPathToFolder(full.Substring(0, slash), False, "")
      If folder Is Nothing Then Return ""
      Return If(CStr(siGlobs.objWrap.Scalar("SELECT MIN(ID) FROM files WHERE FolderID=@p0 AND OriginalFilename=@p1 AND Deleted=0 AND UploadComplete=1", folder.ID, full.Substring(slash + 1))), "")
    End Function

    ''' <summary>Files uploaded after the stamp into folders the caller may read.</summary>
    Public Function FileListNewSince(since As String) As String
      Return RowsXml(siGlobs.objWrap.Query("SELECT fi.ID, fi.FolderID, fo.FolderPath, fi.OriginalFilename, fi.FileSize, fi.UploadStamp, fi.UploadUsername FROM files fi JOIN folders fo ON fo.ID=fi.FolderID " &
        "WHERE fi.Deleted=0 AND fi.UploadComplete=1 AND fi.UploadStamp>@p4 AND " & RightSql & " ORDER BY fi.UploadStamp", RightArgs(siGlobs, 20, CDate(since))), "File")
    End Function

    Public Function FileGetDetailsHashtable(fileID As String, ByRef details As SILDictionary(Of String, String)) As Boolean
      Dim folder As SILFolder = Nothing
      If FileWithRight(fileID, "read", folder) Is Nothing Then Return False
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT fi.ID, fi.FolderID, fo.FolderPath, fi.OriginalFilename, fi.FileSize, fi.UploadStamp, fi.UploadUsername, fi.UploadAgentBrand, fi.Comment, fi.MiscBitField " &
                                                    "FROM files fi JOIN folders fo ON fo.ID=fi.FolderID WHERE fi.ID=@p0", CLng(fileID))
      details = SILDBWrap.RowToDictionary(rows.Rows(0))
      Return True
    End Function

    ''' <summary>
    ''' The listed files' contents as a byte string: one file as it is, more than one as a zip
    ''' archive of them. False (with the engine's error) when any cannot be read.
    ''' </summary>
    Public Function FileINLISTReadBuffer(fileIDs As String(), count As Integer, format As String, agentBrand As String, agentVersion As String, remoteIP As String, ByRef contents As String) As Boolean
      Dim files As New List(Of SILFile)
      For i As Integer = 0 To count - 1
        Dim folder As SILFolder = Nothing
        Dim file As SILFile = FileWithRight(fileIDs(i), "read", folder)
        If file Is Nothing Then Return False
        files.Add(file)
      Next
      If files.Count = 0 Then Return Fail(2058, "No file was named.")
      If files.Count = 1 Then
        contents = SILUtility.ByteChars.GetString(ReadStored(files(0).ID))
      Else
        Using buffer As New MemoryStream()
          Using zip As New ZipArchive(buffer, ZipArchiveMode.Create, True)
            For Each file As SILFile In files
              Dim data As Byte() = ReadStored(file.ID)
              Using entry As Stream = zip.CreateEntry(file.OriginalFilename).Open()
                entry.Write(data, 0, data.Length)
              End Using
            Next
          End Using
          contents = SILUtility.ByteChars.GetString(buffer.ToArray())
        End Using
      End If
      For Each file As SILFile In files
        FileDeleteNewFileTokens(CStr(file.ID), "", siGlobs.objUser.Username)
      Next
      Return True
    End Function

  End Class

End Namespace
