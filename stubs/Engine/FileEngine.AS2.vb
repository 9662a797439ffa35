' STAND-IN for the product's back-end engine: the file engine's FileDelete as the AS2 receiver
' calls it (the file's row is marked deleted and its stored content removed).
Imports ValvoVex.DMZ.Application.Contracts.FileSystem

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FileEngine

    ''' <summary>Deletes a file of the folder; 40 when done.</summary>
    Public Function FileDelete(fileID As String, folder As SILFolder, b1 As Boolean, b2 As Boolean) As Integer
      Parent.ClearError()
      If Not IsNumeric(fileID) OrElse folder Is Nothing Then
        Parent.ErrorCode = 2850 : Parent.ErrorDescription = "The file " & fileID & " does not exist."
        Return 20
      End If
      siGlobs.objWrap.Execute("UPDATE files SET Deleted=1 WHERE ID=@p0 AND FolderID=@p1", CLng(fileID), folder.ID)
      siGlobs.FileSystemFactory.Create().Delete(New DataFilePath(folder.InstID, folder.ID, fileID))
      Return 40
    End Function

  End Class

End Namespace
