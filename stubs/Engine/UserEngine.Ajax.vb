' STAND-IN for the product's back-end engine's user engine (see UserEngine.vb): a user's address
' book as rows, for ajax.aspx.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class UserEngine

    ''' <summary>
    ''' The user's visible address book entries as rows Type ("user", "group", or "unreg" for an
    ''' address that is no user's), ID, Name (the full name), Email and LoginName. When
    ''' uniqueFullNames is given it gets the lower-cased full names that no other user of the
    ''' organisation shares.
    ''' </summary>
    Public Function UserListUserAddressBook(username As String, unused As String, sortColumn As String, sortOrder As String, uniqueFullNames As SILDictionary(Of String, String)) As List(Of SILDictionary(Of String, String))
      Dim rows As DataTable = Wrap.Query(
        "SELECT CASE WHEN a.EntryType='user' AND u.ID IS NULL THEN 'unreg' ELSE a.EntryType END AS Type, a.Entry AS ID, " &
        "COALESCE(NULLIF(u.RealName, ''), u.LoginName, g.Name, a.Entry) AS Name, COALESCE(u.Email, IF(g.ID IS NULL, a.Entry, '')) AS Email, COALESCE(u.LoginName, '') AS LoginName, " &
        "(SELECT COUNT(*) FROM users o WHERE o.InstID=u.InstID AND o.Deleted=0 AND o.RealName=u.RealName) AS SameName " &
        "FROM addressbook a LEFT JOIN users u ON a.EntryType='user' AND u.Username=a.Entry LEFT JOIN usergroups g ON a.EntryType='group' AND g.Name=a.Entry AND g.InstID=@p2 " &
        "WHERE a.OwnerType='user' AND a.Owner=@p0 AND a.Hidden=0 ORDER BY " & If(LCase(sortColumn) = "type", "Type", "Name") & If(LCase(sortOrder) = "desc", " DESC", " ASC"),
        If(username, ""), "", InstID)
      Dim list As New List(Of SILDictionary(Of String, String))
      For Each row As DataRow In rows.Rows
        Dim entry As SILDictionary(Of String, String) = SILDBWrap.RowToDictionary(row)
        If uniqueFullNames IsNot Nothing AndAlso entry("Type") = "user" AndAlso entry("SameName") = "1" Then uniqueFullNames(entry("Name").ToLower()) = entry("ID")
        entry.Remove("SameName")
        list.Add(entry)
      Next
      Return list
    End Function

  End Class

End Namespace
