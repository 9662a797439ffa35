' STAND-IN for the product's user sub-engine (objEngine.userEngine), which is not part of this
' code: users, their address books, certificates and keys, group membership and password change
' requests, kept in the users, addressbook, certinfo, groupmembers and passchangerequests tables.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_userEngine As UserEngine
    Public ReadOnly Property userEngine As UserEngine
      Get
        If m_userEngine Is Nothing Then m_userEngine = New UserEngine(Me, siGlobs)
        Return m_userEngine
      End Get
    End Property
  End Class

  Partial Public Class UserEngine
    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Private ReadOnly Property InstID As Integer
      Get
        Return siGlobs.objUser.InstID
      End Get
    End Property

    ''' <summary>Rows as &lt;listTag&gt;&lt;rowTag&gt;&lt;Column&gt;value...&lt;/listTag&gt;, values escaped.</summary>
    Friend Shared Function TableXml(table As DataTable, listTag As String, rowTag As String) As String
      Dim sb As New Text.StringBuilder("<" & listTag & ">")
      For Each row As DataRow In table.Rows
        sb.Append("<" & rowTag & ">")
        For Each col As DataColumn In table.Columns
          SILUtility.MakeTag(sb, col.ColumnName, SILUtility.XHTMLClean(SILDBWrap.MakeNonNull(row(col), ""), True))
        Next
        sb.Append("</" & rowTag & ">")
      Next
      Return sb.Append("</" & listTag & ">").ToString()
    End Function

    ''' <summary>The username of a login name in the current organisation; "" when there is none.</summary>
    Public Function UserLoginNameToUsername(loginName As String) As String
      If String.IsNullOrEmpty(loginName) Then Return ""
      Dim found As Object = Wrap.Scalar("SELECT Username FROM users WHERE LoginName=@p0 AND InstID=@p1", loginName, InstID)
      If found Is Nothing Then found = Wrap.Scalar("SELECT Username FROM users WHERE Username=@p0 AND InstID=@p1", loginName, InstID)
      Return If(found Is Nothing, "", CStr(found))
    End Function

    Private Function UserRow(username As String) As DataRow
      Dim table As DataTable = Wrap.Query("SELECT * FROM users WHERE Username=@p0", username)
      If table.Rows.Count = 0 Then Return Nothing
      Return table.Rows(0)
    End Function

#Region "Sign-on checks and password change requests"

    ''' <summary>
    ''' The FTP client certificate check: the certificate's hash must be registered for the user
    ''' (certinfo CertType 1, DataType 1). PWRequired tells whether the user's certificate is
    ''' required (no password fallback); PWReset whether a password must follow.
    ''' </summary>
    Public Function UserCheckClientCert(username As String, iface As Integer, audit As Boolean, cert As Object,
                                        certCN As String, keyHash As String, issuerCN As String,
                                        ByRef PWRequired As Boolean, ByRef PWReset As Boolean) As Boolean
      Dim user As DataRow = UserRow(username)
      If user Is Nothing Then Return Fail(2050, siGlobs.objI11N.GetMsg(60001))
      Dim certRequired As Boolean = SILDBWrap.MakeNonNull(user("FTPCertRequired"), "0") = "1"
      Dim plusPW As Boolean = SILDBWrap.MakeNonNull(user("FTPCertPlusPW"), "0") = "1"
      If keyHash <> "" AndAlso Wrap.Query("SELECT ID FROM certinfo WHERE Username=@p0 AND CertType=1 AND DataType=1 AND CertData=@p1", username, keyHash).Rows.Count > 0 Then
        PWRequired = plusPW
        PWReset = plusPW
        Return True
      End If
      PWRequired = certRequired
      PWReset = True
      If Wrap.Query("SELECT ID FROM certinfo WHERE Username=@p0 AND CertType=1 AND DataType=1", username).Rows.Count > 0 Then
        Return Fail(2414, siGlobs.objI11N.GetMsg(60003))
      End If
      Return Fail(2415, siGlobs.objI11N.GetMsg(60002))
    End Function

    ''' <summary>Records a user's request for a new password, where the organisation takes them.</summary>
    Public Sub UserProcessPassChangeRequest(loginName As String, note As String)
      Dim username As String = UserLoginNameToUsername(loginName)
      Dim allowed As Boolean = SILUtility.StrToBool(CStr(If(Wrap.Scalar("SELECT AllowPassChangeRequests FROM institutions WHERE ID=@p0", InstID), "0")))
      If username = "" OrElse Not allowed Then
        siGlobs.objDebug.Log(40, "UserProcessPassChangeRequest: no request recorded for '" & loginName & "' in org " & InstID)
        Return
      End If
      Wrap.Execute("INSERT INTO passchangerequests (InstID, Username, Note, Timestamp) VALUES (@p0, @p1, @p2, @p3)", InstID, username, If(note, ""), Date.Now)
    End Sub

    Public Sub UserDeletePasswordChangeConfirmation(code As String)
      Wrap.Execute("DELETE FROM passchangeconfirmations WHERE Code=@p0", code)
    End Sub

#End Region

#Region "Users"

    ''' <summary>
    ''' Adds a user to the organisation (InstID, or the caller's when empty) and hands back its
    ''' username (InstID-login) in newUsername. False when the login name is taken or missing.
    ''' </summary>
    Public Function UserAdd(loginName As String, ByRef newUsername As String, email As String, notes As String,
                            password As String, userInstID As String, fullName As String, loginAlias As String,
                            status As String, permission As Integer, s11 As String, s12 As String,
                            homeFolderPath As String, s14 As String, s15 As String, expireDays As String,
                            b17 As Boolean, s18 As String, b19 As Boolean, b20 As Boolean, n21 As Integer,
                            n22 As Integer, s23 As String, s24 As String, s25 As String, b26 As Boolean) As Boolean
      Dim inst As Integer = If(IsNumeric(userInstID), CInt(userInstID), InstID)
      If String.IsNullOrEmpty(loginName) Then Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      If Wrap.Query("SELECT ID FROM users WHERE LoginName=@p0 AND InstID=@p1", loginName, inst).Rows.Count > 0 Then
        Return Fail(2850, "The login name '" & loginName & "' is already in use.")
      End If
      Dim username As String = inst & "-" & loginName
      Dim salt As String = Guid.NewGuid().ToString("N")
      If String.IsNullOrEmpty(password) Then password = Guid.NewGuid().ToString("N")
      Wrap.Execute("INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Email, Notes, Salt, Password, Status, HomeFolderPath) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 'active', @p9)",
                   username, loginName, inst, permission, If(fullName, loginName), If(email, ""), If(notes, ""), salt, SILCrypt.HashPassword(salt, password),
                   If(homeFolderPath, ""))
      newUsername = username
      Return True
    End Function

    ''' <summary>A new user with the template user's settings and groups; its username in newUsername.</summary>
    Public Function UserAddClone(templateUsername As String, loginName As String, ByRef newUsername As String,
                                 fullName As String, email As String, password As String, s7 As String, s8 As String,
                                 s9 As String, s10 As String, x11 As Object, b12 As Boolean, b13 As Boolean,
                                 n14 As Integer, n15 As Integer, s16 As String, s17 As String, s18 As String) As Boolean
      Dim template As DataRow = UserRow(templateUsername)
      If template Is Nothing Then Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      If Not UserAdd(loginName, newUsername, email, SILDBWrap.MakeNonNull(template("Notes"), ""), password, CStr(template("InstID")), fullName, loginName,
                     "1", CInt(template("Permission")), "", "", SILDBWrap.MakeNonNull(template("HomeFolderPath"), ""), "", "", "", False, "", False, False, 3, 3, "", "", "", False) Then Return False
      Wrap.Execute("UPDATE users n JOIN users t ON t.Username=@p1 SET n.AllowedInterfaces=t.AllowedInterfaces, n.SSHCertRequired=t.SSHCertRequired, n.SSHCertPlusPW=t.SSHCertPlusPW, " &
                   "n.FTPCertRequired=t.FTPCertRequired, n.FTPCertPlusPW=t.FTPCertPlusPW WHERE n.Username=@p0", newUsername, templateUsername)
      Wrap.Execute("INSERT INTO groupmembers (GroupID, Username, IsAdmin) SELECT GroupID, @p0, 0 FROM groupmembers WHERE Username=@p1", newUsername, templateUsername)
      Return True
    End Function

    Public Function UserDelete(username As String, bypassUserStorage As String) As Boolean
      For Each sql As String In {"DELETE FROM groupmembers WHERE Username=@p0", "DELETE FROM addressbook WHERE (OwnerType='user' AND Owner=@p0) OR (EntryType='user' AND Entry=@p0)",
                                 "DELETE FROM certinfo WHERE Username=@p0", "DELETE FROM users WHERE Username=@p0"}
        Wrap.Execute(sql, username)
      Next
      siGlobs.objDebug.Log(40, "UserDelete: " & username & " deleted, storage " & If(SILUtility.StrToBool(bypassUserStorage), "kept", "removed with the user"))
      Return True
    End Function

    Public Function UserGetDetailsXml(username As String, full As Boolean) As String
      Dim columns As String = "Username, LoginName, InstID, Permission, RealName, Email, Status"
      If full Then columns &= ", Notes, HomeFolderPath, MustChangePassword, AllowedInterfaces, SSHCertRequired, SSHCertPlusPW, FTPCertRequired, FTPCertPlusPW"
      Dim table As DataTable = Wrap.Query("SELECT " & columns & " FROM users WHERE Username=@p0", username)
      If table.Rows.Count = 0 Then
        Fail(2850, siGlobs.objI11N.GetMsg(60001))
        Return ""
      End If
      Dim xml As String = TableXml(table, "Users", "User")
      Return xml.Substring("<Users>".Length, xml.Length - "<Users></Users>".Length)
    End Function

    Public Function UserGetHomeFolder(username As String) As String
      Return CStr(If(Wrap.Scalar("SELECT HomeFolderPath FROM users WHERE Username=@p0", username), ""))
    End Function

#End Region

#Region "Changes to a user"

    Private Function SetColumn(username As String, column As String, value As Object) As Boolean
      If Wrap.Execute("UPDATE users SET " & column & "=@p1 WHERE Username=@p0", username, value) = 0 AndAlso UserRow(username) Is Nothing Then
        Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      End If
      Return True
    End Function

    ''' <summary>Changes the user's full name, e-mail and notes (empty values leave them).</summary>
    Public Function UserChangeDetails(username As String, loginName As String, fullName As String, email As String, s5 As String,
                                      notes As String, s7 As String, s8 As String, s9 As String, b10 As Boolean, n11 As Integer) As Boolean
      If UserRow(username) Is Nothing Then Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      If Not String.IsNullOrEmpty(fullName) Then SetColumn(username, "RealName", fullName)
      If Not String.IsNullOrEmpty(email) Then
        If Not UserChangeEmail(username, email, 1, True) Then Return False
      End If
      If Not String.IsNullOrEmpty(notes) Then SetColumn(username, "Notes", notes)
      Return True
    End Function

    Public Function UserChangeEmail(username As String, email As String, n As Integer, b As Boolean) As Boolean
      If Not SILUtility.isValidEmail(email, True) Then Return Fail(2850, "Invalid e-mail address '" & email & "'.")
      Return SetColumn(username, "Email", email)
    End Function

    Private Shared ReadOnly SecuritySettings As String() = {"Permission", "Status", "AllowedInterfaces", "SSHCertRequired", "SSHCertPlusPW", "FTPCertRequired", "FTPCertPlusPW", "MustChangePassword"}
    Private Shared ReadOnly UserSettings As String() = {"RealName", "Email", "Notes", "HomeFolderPath"}

    Private Function ChangeNamedSetting(username As String, name As String, value As String, allowed As String()) As Boolean
      For Each column As String In allowed
        If String.Equals(column, name, StringComparison.OrdinalIgnoreCase) Then Return SetColumn(username, column, value)
      Next
      Return Fail(2850, "Unknown setting '" & name & "'.")
    End Function

    Public Function UserChangeSecurity(username As String, name As String, value As String, b As Boolean) As Boolean
      Return ChangeNamedSetting(username, name, value, SecuritySettings)
    End Function

    Public Function UserChangeSetting(username As String, name As String, value As String, b As Boolean) As Boolean
      Return ChangeNamedSetting(username, name, value, UserSettings)
    End Function

#End Region

#Region "Address books"

    ''' <summary>Splits "user:name" / "group:name" (no prefix: a user).</summary>
    Friend Shared Sub SplitEntry(entry As String, ByRef entryType As String, ByRef name As String)
      entryType = "user"
      name = If(entry, "")
      Dim colon As Integer = name.IndexOf(":"c)
      If colon > 0 AndAlso InStr("user group", LCase(name.Substring(0, colon))) > 0 Then
        entryType = LCase(name.Substring(0, colon))
        name = name.Substring(colon + 1)
      End If
    End Sub

    Friend Function AddAddrBookEntry(ownerType As String, owner As String, entry As String, hidden As String) As Boolean
      Dim entryType As String = "", name As String = ""
      SplitEntry(entry, entryType, name)
      If name = "" Then Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      If Wrap.Query("SELECT ID FROM addressbook WHERE OwnerType=@p0 AND Owner=@p1 AND EntryType=@p2 AND Entry=@p3", ownerType, owner, entryType, name).Rows.Count = 0 Then
        Wrap.Execute("INSERT INTO addressbook (OwnerType, Owner, EntryType, Entry, Hidden) VALUES (@p0, @p1, @p2, @p3, @p4)", ownerType, owner, entryType, name, If(SILUtility.StrToBool(hidden), 1, 0))
      End If
      Return True
    End Function

    Friend Function DeleteAddrBookEntry(ownerType As String, owner As String, entry As String, entryType As String) As Boolean
      Dim name As String = entry
      If entryType <> "user" AndAlso entryType <> "group" Then SplitEntry(entry, entryType, name)
      If Wrap.Execute("DELETE FROM addressbook WHERE OwnerType=@p0 AND Owner=@p1 AND EntryType=@p2 AND Entry=@p3", ownerType, owner, entryType, name) = 0 Then
        Return Fail(2850, "No address book entry '" & entry & "'.")
      End If
      Return True
    End Function

    Public Function UserAddAddrBookEntry(username As String, entry As String, hidden As String) As Boolean
      Return AddAddrBookEntry("user", username, entry, hidden)
    End Function

    Public Function UserDeleteAddrBookEntry(username As String, entry As String, entryType As String) As Boolean
      Return DeleteAddrBookEntry("user", username, entry, entryType)
    End Function

    Friend Function AddressBookXml(ownerType As String, owner As String, sortColumn As String, sortOrder As String, includeHidden As Boolean) As String
      Dim orderBy As String = If(LCase(sortColumn) = "type", "a.EntryType", "Name")
      Return TableXml(Wrap.Query("SELECT a.EntryType AS Type, a.Entry AS ID, COALESCE(u.LoginName, g.Name, a.Entry) AS Name, COALESCE(u.RealName, g.Description, '') AS RealName, COALESCE(u.Email, '') AS Email " &
                                 "FROM addressbook a LEFT JOIN users u ON a.EntryType='user' AND u.Username=a.Entry LEFT JOIN usergroups g ON a.EntryType='group' AND g.Name=a.Entry AND g.InstID=@p2 " &
                                 "WHERE a.OwnerType=@p0 AND a.Owner=@p1" & If(includeHidden, "", " AND a.Hidden=0") & " ORDER BY " & orderBy & If(LCase(sortOrder) = "desc", " DESC", " ASC"),
                                 ownerType, owner, InstID), "AddressBook", "Entry")
    End Function

    Public Function UserListAddressBook(username As String, includeHidden As Boolean, b As Boolean) As String
      Return AddressBookXml("user", username, "Name", "asc", includeHidden)
    End Function

    Public Function UserListUserAddressBookXML(username As String, sortKeys As String, sortColumn As String, sortOrder As String, scope As String) As String
      If Not String.IsNullOrEmpty(sortKeys) Then sortColumn = sortKeys
      Return AddressBookXml("user", username, sortColumn, sortOrder, scope = "all")
    End Function

#End Region

#Region "Temporary users"

    ''' <summary>Puts a (temporary) user into every group the caller belongs to.</summary>
    Public Function UserTempAddToMyGroups(username As String, s As String) As Boolean
      Wrap.Execute("INSERT INTO groupmembers (GroupID, Username, IsAdmin) SELECT GroupID, @p0, 0 FROM groupmembers WHERE Username=@p1 " &
                   "AND GroupID NOT IN (SELECT GroupID FROM (SELECT GroupID FROM groupmembers WHERE Username=@p0) m)", username, siGlobs.objUser.Username)
      Return True
    End Function

    ''' <summary>Records the welcome message to the new user (notifications are recorded, not mailed).</summary>
    Public Sub UserSendImmediateWelcomeMessage(username As String, email As String, password As String, lang As String)
      Dim user As DataRow = UserRow(username)
      If user Is Nothing Then
        Fail(2850, siGlobs.objI11N.GetMsg(60001))
        Return
      End If
      Dim address As String = If(String.IsNullOrEmpty(email), CStr(user("Email")), email)
      Wrap.Execute("INSERT INTO notifications (PkgID, Email, Subject, Body) VALUES (0, @p0, @p1, @p2)", address, "Welcome",
                   "Your account " & CStr(user("LoginName")) & " is ready." & If(String.IsNullOrEmpty(password), "", " Your password is " & password & ".") &
                   If(String.IsNullOrEmpty(lang), "", " (" & lang & ")"))
    End Sub

#End Region

#Region "Groups of a user"

    Public Function UserGroupMemberAdd(groupName As String, username As String, b As Boolean) As Boolean
      Dim groupID As String = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(groupName)
      If CLng(groupID) <= 0 Then Return Fail(2850, siGlobs.objI11N.GetMsg(60020, groupName))
      If Wrap.Query("SELECT GroupID FROM groupmembers WHERE GroupID=@p0 AND Username=@p1", groupID, username).Rows.Count = 0 Then
        Wrap.Execute("INSERT INTO groupmembers (GroupID, Username, IsAdmin) VALUES (@p0, @p1, 0)", groupID, username)
      End If
      Return True
    End Function

    Public Function UserGroupMemberDelete(groupName As String, username As String, b As Boolean) As Boolean
      Dim groupID As String = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(groupName)
      If CLng(groupID) <= 0 Then Return Fail(2850, siGlobs.objI11N.GetMsg(60020, groupName))
      Wrap.Execute("DELETE FROM groupmembers WHERE GroupID=@p0 AND Username=@p1", groupID, username)
      Return True
    End Function

    Public Function UserListMemberGroupsXml(username As String, b As Boolean) As String
      Return TableXml(Wrap.Query("SELECT g.ID, g.Name, g.Description, m.IsAdmin FROM usergroups g JOIN groupmembers m ON m.GroupID=g.ID WHERE m.Username=@p0 ORDER BY g.Name", username), "Groups", "Group")
    End Function

    Public Function UserListNotMemberGroups(username As String, b As Boolean) As String
      Return TableXml(Wrap.Query("SELECT g.ID, g.Name, g.Description FROM usergroups g WHERE g.InstID=(SELECT InstID FROM users WHERE Username=@p0) " &
                                 "AND g.ID NOT IN (SELECT GroupID FROM groupmembers WHERE Username=@p0) ORDER BY g.Name", username), "Groups", "Group")
    End Function

#End Region

  End Class

End Namespace
