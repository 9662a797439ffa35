Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUser

    Private m_folderState As SILFolderState

    ''' <summary>The folder the user is working in.</summary>
    Public ReadOnly Property FolderState As SILFolderState
      Get
        If m_folderState Is Nothing Then m_folderState = New SILFolderState(siGlobs)
        Return m_folderState
      End Get
    End Property

    ''' <summary>
    ''' Whether the user has a right on the folder: "read", "write", "list", "delete", or
    ''' "admin"/"xsettings". The folder's owner and the organisation's administrators
    ''' (permission 30 and up) have every right; others have what folderperms grants them or their groups.
    ''' </summary>
    Public Function MayXF(folder As SILFolder, right As String) As Boolean
      If folder Is Nothing OrElse Username = "" Then Return False
      If String.Equals(folder.Owner, Username, StringComparison.OrdinalIgnoreCase) Then Return True
      If Permission >= 30 AndAlso InstID = folder.InstID Then Return True
      Dim bit As Integer
      Select Case LCase(right)
        Case "read" : bit = 20
        Case "write" : bit = 21
        Case "list" : bit = 22
        Case "delete" : bit = 23
        Case "admin", "xsettings" : bit = 25
        Case Else : Return False
      End Select
      Return siGlobs.objWrap.Scalar("SELECT 1 FROM folderperms WHERE FolderID=@p0 AND (Permission & @p2)<>0 AND (Username=@p1 OR (Username='' AND GroupID IN (SELECT GroupID FROM groupmembers WHERE Username=@p1)))",
                                    folder.ID, Username, 1 << bit) IsNot Nothing
    End Function

  End Class

End Namespace
