''' <summary>
''' Plain data shapes for wizard metadata: a folder's ID, name and path, plus a home folder and a
''' folder list.
''' </summary>
Public Class FolderDto

    Public Property Id As Long

    Public Property Name As String
    
    Public Property FolderPath As String
    
End Class

Public Class WizardMetadataDto
    
    Public Property HomeFolder As FolderDto

    Public Property FolderList As List(Of FolderDto)

End Class
