Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' Implements IFoldersDAO by reading folders from the SILEngine supplied to the constructor rather
''' than from the userId.
''' </summary>
Public Class SilEngineFoldersDAO
    Implements IFoldersDAO

    Private Dim _objEngine As SILEngine

    Sub New(objEngine As SILEngine)
        _objEngine = objEngine
    End Sub

    ''' <summary>
    ''' The userId argument is not read, so every caller gets the engine's upload-allowed listing in
    ''' the order the engine returns it.
    ''' </summary>
    Public Function GetWritableFolders(userId As String) As List(Of FolderDto) Implements IFoldersDAO.GetWritableFolders
        ' This stays Nothing, not an empty list, when the engine returns Nothing.
        Dim listOfFoldersDto As List(Of FolderDto) = Nothing
        Dim listOfQuickFolders = _objEngine.folderEngine.FolderListUploadAllowedQuick("Name", "", "", "")
        If listOfQuickFolders IsNot Nothing Then
            listOfFoldersDto = listOfQuickFolders.Select(
                Function(folder) MapFolderToDto(folder)
                ).ToList()
        End If
        Return listOfFoldersDto
    End Function

    ''' <summary>
    ''' Each entry needs ID, Name and FolderPath values. CLng throws if ID is not numeric, and that
    ''' exception ends the whole GetWritableFolders call.
    ''' </summary>
    Private Function MapFolderToDto(folderData As Core.SILDictionary(Of String, String)) As FolderDto
        Return New FolderDto With
            {
                .Id = CLng(folderData("ID")),
                .Name = folderData("Name"),
                .FolderPath = folderData("FolderPath")
                }
    End Function
    
End Class
