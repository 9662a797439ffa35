''' <summary>
''' Declares one lookup: the folders a given user id can write to.
''' </summary>
Public Interface IFoldersDAO
    Function GetWritableFolders(ByVal userId As String) As List(Of FolderDto)
End Interface
