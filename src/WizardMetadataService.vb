''' <summary>
''' Assembles one user's wizard metadata from two injected data-access objects: the user-info store
''' supplies the home folder and the folder store supplies the writable folders. Both results go
''' into the DTO unchanged.
''' </summary>
Public Class WizardMetadataService
    Implements IWizardMetadataService

    Private ReadOnly _userinfoDao As IUserInfoDAO
    Private ReadOnly _foldersDao As IFoldersDAO

    Public Sub New(userinfoDao As IUserInfoDAO, foldersDao As IFoldersDAO)
        _userinfoDao = userinfoDao
        _foldersDao = foldersDao
    End Sub
    
    Public Function GetWizardMetadata(userId As String) As WizardMetadataDto Implements IWizardMetadataService.GetWizardMetadata
        Return New WizardMetadataDto With
            {
                .HomeFolder = _userinfoDao.GetHomeFolder(userId),
                .FolderList = _foldersDao.GetWritableFolders(userId)
                }
    End Function
End Class
