' STAND-IN (part of the engine stand-in, see SILEngine.vb): the row lists and the caller's rights
' that the folder, file and message members behind machine.aspx share.
Namespace ValvoVex.DMZ.ClassLib

  Friend Module EngineRows

    ''' <summary>&lt;tag&gt;&lt;Column&gt;value&lt;/Column&gt;...&lt;/tag&gt; for each row, values escaped.</summary>
    Function RowsXml(table As DataTable, tag As String) As String
      Dim sb As New Text.StringBuilder()
      For Each row As DataRow In table.Rows
        sb.Append("<").Append(tag).Append(">")
        For Each col As DataColumn In table.Columns
          SILUtility.MakeTag(sb, col.ColumnName, SILUtility.XHTMLClean(SILDBWrap.MakeNonNull(row(col), "")))
        Next
        sb.Append("</").Append(tag).Append(">")
      Next
      Return sb.ToString()
    End Function

    Function IsOrgAdmin(globs As SILGlobals) As Boolean
      Dim level As Object = globs.objWrap.Scalar("SELECT Permission FROM users WHERE Username=@p0", globs.objUser.Username)
      Return level IsNot Nothing AndAlso CInt(level) >= 30
    End Function

    ''' <summary>
    ''' The SQL condition (folders aliased fo) that the caller holds the right bit on the folder, in
    ''' the caller's organisation; it reads @p0..@p3, which RightArgs gives.
    ''' </summary>
    Friend Const RightSql As String = "fo.InstID=@p0 AND (@p2=1 OR fo.Owner=@p1 OR EXISTS(SELECT 1 FROM folderperms pe WHERE pe.FolderID=fo.ID AND (pe.Username=@p1 OR (pe.Username='' AND pe.GroupID IN (SELECT GroupID FROM groupmembers WHERE Username=@p1))) AND (pe.Permission & @p3)<>0))"

    Function RightArgs(globs As SILGlobals, bit As Integer, ParamArray more As Object()) As Object()
      Dim args As New List(Of Object) From {globs.objUser.InstID, globs.objUser.Username, If(IsOrgAdmin(globs), 1, 0), 1 << bit}
      args.AddRange(more)
      Return args.ToArray()
    End Function

    ''' <summary>"Name"/"Size"/"Date"/"ID" (with " desc") to an ORDER BY column of files (fi).</summary>
    Function FileOrder(sortKey As String) As String
      Dim key As String = LCase(Trim(If(sortKey, "")))
      Dim dir As String = If(key.EndsWith(" desc"), " DESC", "")
      Select Case key.Replace(" desc", "")
        Case "size", "filesize" : Return "fi.FileSize" & dir
        Case "date", "uploadstamp" : Return "fi.UploadStamp" & dir
        Case "id" : Return "fi.ID" & dir
        Case Else : Return "fi.OriginalFilename" & dir
      End Select
    End Function

    ''' <summary>The text as a LIKE pattern that matches only itself.</summary>
    Function LikeEscape(text As String) As String
      Return If(text, "").Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
    End Function

    Function LikeText(text As String) As String
      Return "%" & LikeEscape(text) & "%"
    End Function

    ''' <summary>A wildcard pattern (* and ?) as a LIKE pattern.</summary>
    Function WildcardLike(pattern As String) As String
      If String.IsNullOrEmpty(pattern) Then Return "%"
      Return LikeEscape(pattern).Replace("*", "%").Replace("?", "_")
    End Function

  End Module

End Namespace
