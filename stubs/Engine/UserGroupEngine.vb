' STAND-IN for the product's group sub-engine (objEngine.userGroupEngine), which is not part of
' this code: the organisation's user groups, their members and address books, in the usergroups,
' groupmembers and addressbook tables.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_userGroupEngine As UserGroupEngine
    Public ReadOnly Property userGroupEngine As UserGroupEngine
      Get
        If m_userGroupEngine Is Nothing Then m_userGroupEngine = New UserGroupEngine(Me, siGlobs)
        Return m_userGroupEngine
      End Get
    End Property
  End Class

  Partial Public Class UserGroupEngine
    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Private Function NoGroup(groupID As Object) As Boolean
      Return Fail(2850, siGlobs.objI11N.GetMsg(60020, groupID))
    End Function

    ''' <summary>The ID of the named group of the current organisation; "0" when there is none.</summary>
    Public Function UserGroupNameToID(name As String) As String
      Dim id As Object = Wrap.Scalar("SELECT ID FROM usergroups WHERE Name=@p0 AND InstID=@p1", If(name, ""), siGlobs.objUser.InstID)
      Return If(id Is Nothing, "0", CStr(id))
    End Function

    ''' <summary>Creates a group; its new ID, or False when the name is taken.</summary>
    Public Function UserGroupAdd(name As String, description As String, s3 As String, s4 As String) As String
      If String.IsNullOrEmpty(name) Then Return NoGroup(name)
      If UserGroupNameToID(name) <> "0" Then Return Fail(2850, "The group '" & name & "' already exists.")
      Return CStr(Wrap.Insert("INSERT INTO usergroups (InstID, Name, Description) VALUES (@p0, @p1, @p2)", siGlobs.objUser.InstID, name, If(description, "")))
    End Function

    Public Function UserGroupDelete(groupID As Integer) As Boolean
      Dim name As Object = Wrap.Scalar("SELECT Name FROM usergroups WHERE ID=@p0", groupID)
      If name Is Nothing Then Return NoGroup(groupID)
      Wrap.Execute("DELETE FROM groupmembers WHERE GroupID=@p0", groupID)
      Wrap.Execute("DELETE FROM addressbook WHERE (OwnerType='group' AND Owner=@p0) OR (EntryType='group' AND Entry=@p1)", CStr(groupID), name)
      Wrap.Execute("DELETE FROM usergroups WHERE ID=@p0", groupID)
      Return True
    End Function

    ''' <summary>Changes the group's Name or Description.</summary>
    Public Function UserGroupChangeSetting(groupID As String, name As String, value As String, b As Boolean) As Boolean
      For Each column As String In {"Name", "Description"}
        If String.Equals(column, name, StringComparison.OrdinalIgnoreCase) Then
          If Wrap.Execute("UPDATE usergroups SET " & column & "=@p1 WHERE ID=@p0", groupID, If(value, "")) = 0 Then Return NoGroup(groupID)
          Return True
        End If
      Next
      Return Fail(2850, "Unknown setting '" & name & "'.")
    End Function

    Public Function UserGroupGetQuickDetails(groupID As Integer) As String
      Dim table As DataTable = Wrap.Query("SELECT g.ID, g.Name, g.Description, (SELECT COUNT(*) FROM groupmembers m WHERE m.GroupID=g.ID) AS MemberCount FROM usergroups g WHERE g.ID=@p0", groupID)
      If table.Rows.Count = 0 Then
        NoGroup(groupID)
        Return ""
      End If
      Dim xml As String = UserEngine.TableXml(table, "Groups", "Group")
      Return xml.Substring("<Groups>".Length, xml.Length - "<Groups></Groups>".Length)
    End Function

    ''' <summary>The organisation's groups: sortColumn, sortOrder, filter on the name, length at most.</summary>
    Public Function UserGroupListXml(sortColumn As String, sortOrder As String, filter As String, criteria As String,
                                     s5 As String, scope As String, length As String) As String
      Dim sql As String = "SELECT g.ID, g.Name, g.Description, (SELECT COUNT(*) FROM groupmembers m WHERE m.GroupID=g.ID) AS MemberCount FROM usergroups g WHERE g.InstID=@p0"
      Dim pattern As String = If(String.IsNullOrEmpty(criteria), filter, criteria)
      If Not String.IsNullOrEmpty(pattern) Then sql &= " AND g.Name LIKE @p1"
      sql &= " ORDER BY " & If(LCase(sortColumn) = "description", "g.Description", "g.Name") & If(LCase(sortOrder) = "desc", " DESC", " ASC")
      If IsNumeric(length) AndAlso CInt(length) > 0 Then sql &= " LIMIT " & CInt(length)
      Return UserEngine.TableXml(Wrap.Query(sql, siGlobs.objUser.InstID, "%" & pattern & "%"), "Groups", "Group")
    End Function

    Public Function UserGroupListMembersXml(groupName As String, b As Boolean) As String
      Dim groupID As String = UserGroupNameToID(groupName)
      If groupID = "0" Then
        NoGroup(groupName)
        Return ""
      End If
      Return UserEngine.TableXml(Wrap.Query("SELECT u.Username, u.LoginName, u.RealName, u.Email, m.IsAdmin FROM groupmembers m JOIN users u ON u.Username=m.Username WHERE m.GroupID=@p0 ORDER BY u.LoginName", groupID), "Members", "Member")
    End Function

    Private Function SetAdmin(groupID As String, username As String, isAdmin As Integer) As Boolean
      If Wrap.Execute("UPDATE groupmembers SET IsAdmin=@p2 WHERE GroupID=@p0 AND Username=@p1", groupID, If(username, ""), isAdmin) = 0 AndAlso
         Wrap.Query("SELECT GroupID FROM groupmembers WHERE GroupID=@p0 AND Username=@p1", groupID, If(username, "")).Rows.Count = 0 Then
        Return Fail(2850, "'" & username & "' is not a member of the group.")
      End If
      Return True
    End Function

    Public Function UserGroupMemberMakeAdmin(groupID As String, username As String) As Boolean
      Return SetAdmin(groupID, username, 1)
    End Function

    Public Function UserGroupMemberMakeNotAdmin(groupID As String, username As String) As Boolean
      Return SetAdmin(groupID, username, 0)
    End Function

    Public Function UserGroupAddAddrBookEntry(groupID As String, entry As String, hidden As String) As Boolean
      Return siGlobs.objEngine.userEngine.AddAddrBookEntry("group", groupID, entry, hidden)
    End Function

    Public Function UserGroupDeleteAddrBookEntry(groupID As String, entry As String, entryType As String) As Boolean
      Return siGlobs.objEngine.userEngine.DeleteAddrBookEntry("group", groupID, entry, entryType)
    End Function

  End Class

End Namespace
