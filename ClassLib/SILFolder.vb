Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>A folder of the file store (a row of the folders table).</summary>
  Partial Public Class SILFolder

    Public ID As Integer
    Public InstID As Integer
    Public ParentID As Integer
    Public Name As String = ""
    Public Path As String = ""
    Public FolderType As Integer
    Public Owner As String = ""

    ''' <summary>Loads the folder; False when there is no such folder.</summary>
    Public Function RepopGivenFolder(wrap As SILDBWrap, folderID As Integer, Optional unused As Integer = -1) As Boolean
      Dim rows As DataTable = wrap.Query("SELECT * FROM folders WHERE ID=@p0", folderID)
      If rows.Rows.Count = 0 Then Return False
      Dim row As DataRow = rows.Rows(0)
      ID = CInt(row("ID"))
      InstID = CInt(row("InstID"))
      ParentID = CInt(row("ParentID"))
      Name = CStr(row("Name"))
      Path = CStr(row("FolderPath"))
      FolderType = CInt(row("FolderType"))
      Owner = CStr(row("Owner"))
      ReadResponse(row)
      Return True
    End Function

    ''' <summary>The folder with this ID (and path hash, when one is given), or Nothing.</summary>
    Public Shared Function FromID(globs As SILGlobals, folderID As String, Optional pathHash As String = "", Optional unused As Integer = -1) As SILFolder
      If Not IsNumeric(folderID) Then Return Nothing
      Dim folder As New SILFolder()
      If Not folder.RepopGivenFolder(globs.objWrap, CInt(folderID)) Then Return Nothing
      If Not String.IsNullOrEmpty(pathHash) AndAlso pathHash <> folder.PathHash Then Return Nothing
      Return folder
    End Function

  End Class

  ''' <summary>The folder a user is working in (objUser.FolderState), kept in the session.</summary>
  Public Class SILFolderState

    Private ReadOnly siGlobs As SILGlobals

    Public Sub New(globals As SILGlobals)
      siGlobs = globals
    End Sub

    Public Function GetCurrent() As SILFolder
      If siGlobs.objSession Is Nothing Then Return Nothing
      Return SILFolder.FromID(siGlobs, siGlobs.objSession.GetValue("MyFolderID"))
    End Function

  End Class

End Namespace
