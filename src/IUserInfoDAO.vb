''' <summary>
''' Declares one lookup: the home folder for a given user id.
''' </summary>
Public Interface IUserInfoDAO
    Function GetHomeFolder(userId As String) As FolderDto
End Interface
