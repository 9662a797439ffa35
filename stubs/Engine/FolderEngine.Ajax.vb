' STAND-IN for the product's back-end engine's folder engine (see FolderEngine.vb): the folders
' the caller may upload to, as rows, for the wizard's metadata (ajax.aspx).
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FolderEngine

    ''' <summary>Rows ID, Name, FolderPath of the folders (mailboxes aside) the caller may write to, by name.</summary>
    Public Function FolderListUploadAllowedQuick(sortKey As String, unused2 As String, unused3 As String, unused4 As String) As List(Of SILDictionary(Of String, String))
      Dim list As New List(Of SILDictionary(Of String, String))
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT fo.ID, fo.Name, fo.FolderPath FROM folders fo WHERE " & RightSql & " AND fo.FolderType<>" & SILFolder.TypeMailbox & " ORDER BY fo.Name", RightArgs(siGlobs, 21)).Rows
        list.Add(SILDBWrap.RowToDictionary(row))
      Next
      Return list
    End Function

  End Class

End Namespace
