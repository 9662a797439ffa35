Namespace ValvoVex.DMZ.ClassLib

  ' The user's home folder, for the wizard's metadata (ajax.aspx): the folder at the user's
  ' HomeFolderPath in his organisation.
  Partial Public Class SILUser

    Public ReadOnly Property HomeFolderPath As String
      Get
        Return CStr(If(siGlobs.objWrap.Scalar("SELECT HomeFolderPath FROM users WHERE Username=@p0", Username), ""))
      End Get
    End Property

    Public ReadOnly Property HomeFolderID As Long
      Get
        Return CLng(If(siGlobs.objWrap.Scalar("SELECT ID FROM folders WHERE InstID=@p0 AND FolderPath=@p1", InstID, HomeFolderPath), 0))
      End Get
    End Property

    Public ReadOnly Property HomeFolderName As String
      Get
        Return CStr(If(siGlobs.objWrap.Scalar("SELECT Name FROM folders WHERE InstID=@p0 AND FolderPath=@p1", InstID, HomeFolderPath), ""))
      End Get
    End Property

  End Class

End Namespace
