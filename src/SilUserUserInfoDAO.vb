Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core.Users

''' <summary>
''' Implements IUserInfoDAO from one SILUser, so every call describes that same user.
''' </summary>
Public Class SilUserUserInfoDAO
    Implements IUserInfoDAO

    Private ReadOnly _objUser As SILUser

    Public Sub New(objUser As SILUser)
        _objUser = objUser
    End Sub


    ''' <summary>
    ''' The fields are copied from the SILUser held since construction.
    ''' </summary>
    Public Function GetHomeFolder(userId As String) As FolderDto Implements IUserInfoDAO.GetHomeFolder
        ' userId is ignored, so any argument gives the same values, and each call builds a new
        ' FolderDto.
        Return New FolderDto With
            {
                .Id = _objUser.HomeFolderID,
                .Name = _objUser.HomeFolderName,
                .FolderPath = _objUser.HomeFolderPath
                }
    End Function
End Class
