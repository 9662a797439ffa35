' STAND-IN (part of the engine stand-in, see SILEngine.vb): the folderEngine members behind
' machine.aspx's folder transactions, on the folders, folderperms, foldersettings and files tables.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FolderEngine

    Private Const FolderColumns As String = "fo.ID, fo.InstID, fo.ParentID, fo.Name, fo.FolderPath, fo.FolderType, fo.Owner, fo.LinkID, fo.SystemType"
    Private Const FileColumns As String = "fi.ID, fi.FolderID, fo.FolderPath, fi.OriginalFilename, fi.FileSize, fi.UploadStamp, fi.UploadUsername, fi.Comment"
    Private Const AllRights As Integer = &H2F00005
    ''' <summary>The folderperms rows (of a query whose @p1 is the user) that grant to the user or a group of his.</summary>
    Friend Const PrincipalSql As String = "(Username=@p1 OR (Username='' AND GroupID IN (SELECT GroupID FROM groupmembers WHERE Username=@p1)))"

#Region "Finding folders"

    Public Shared Function NormalizePath(path As String) As String
      path = If(path, "").Replace("\", "/").Trim()
      While path.Contains("//")
        path = path.Replace("//", "/")
      End While
      Return "/" & path.Trim("/"c)
    End Function

    Private Function LoadFolder(where As String, ParamArray args As Object()) As SILFolder
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT " & FolderColumns & " FROM folders fo WHERE " & where & " ORDER BY fo.ID LIMIT 1", args)
      If rows.Rows.Count = 0 Then Return Nothing
      Dim row As DataRow = rows.Rows(0)
      Return New SILFolder With {.ID = CInt(row("ID")), .InstID = CInt(row("InstID")), .ParentID = CInt(row("ParentID")), .Name = CStr(row("Name")),
        .Path = CStr(row("FolderPath")), .FolderType = CInt(row("FolderType")), .Owner = CStr(row("Owner")), .LinkID = CInt(row("LinkID")), .SystemType = CInt(row("SystemType"))}
    End Function

    Friend Function FolderByID(id As Object) As SILFolder
      If Not IsNumeric(id) Then Return Nothing
      Return LoadFolder("fo.ID=@p0 AND fo.InstID=@p1", CLng(id), siGlobs.objUser.InstID)
    End Function

    ''' <summary>The folder with this ID whose path hash is the one given (an empty hash is not checked).</summary>
    Friend Function CheckedFolder(id As Object, pathHash As String) As SILFolder
      Dim folder As SILFolder = FolderByID(id)
      If folder Is Nothing OrElse (Not String.IsNullOrEmpty(pathHash) AndAlso pathHash <> folder.PathHash) Then
        Fail(2850, "Folder " & CStr(id) & " was not found.")
        Return Nothing
      End If
      Return folder
    End Function

    ''' <summary>
    ''' The folder at the path in the caller's organisation; with an owner, also that user's mailbox
    ''' of that name. Nothing when there is none.
    ''' </summary>
    Public Function FolderPathToFolder(path As String, unused As Boolean, owner As String) As SILFolder
      Dim folder As SILFolder = LoadFolder("fo.InstID=@p0 AND fo.FolderPath=@p1", siGlobs.objUser.InstID, NormalizePath(path))
      If folder Is Nothing Then folder = MailboxFolder(If(String.IsNullOrEmpty(owner), siGlobs.objUser.Username, owner), path, False)
      Return folder
    End Function

    ''' <summary>
    ''' The user's mailbox of that name (/Mailboxes/user/name); made when asked to, as a system
    ''' mailbox when the name is one of Inbox, Sent, Drafts, Templates and Trash.
    ''' </summary>
    Friend Function MailboxFolder(owner As String, name As String, create As Boolean) As SILFolder
      name = If(name, "").Trim("/"c, " "c)
      Dim folder As SILFolder = LoadFolder("fo.InstID=@p0 AND fo.Owner=@p1 AND fo.FolderType=@p2 AND fo.Name=@p3", siGlobs.objUser.InstID, owner, SILFolder.TypeMailbox, name)
      If folder IsNot Nothing OrElse Not create OrElse name = "" OrElse name.Contains("/") Then Return folder
      Dim systemType As Integer = If(Array.IndexOf({"Inbox", "Sent", "Drafts", "Templates", "Trash"}, name) >= 0, 1, 0)
      Dim id As Long = siGlobs.objWrap.Insert("INSERT INTO folders (InstID, Name, FolderPath, FolderType, Owner, SystemType) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                              siGlobs.objUser.InstID, name, "/Mailboxes/" & owner & "/" & name, SILFolder.TypeMailbox, owner, systemType)
      Return FolderByID(id)
    End Function

    ''' <summary>The folder's ID as text, "0" when the path names none; a full path must start with "/".</summary>
    Public Function FolderPathToID(path As String, unused As Object, unused2 As Boolean, isFullPath As Boolean) As String
      If isFullPath AndAlso Not If(path, "").Replace("\", "/").StartsWith("/") Then Return "0"
      Dim folder As SILFolder = FolderPathToFolder(path, False, "")
      Return If(folder Is Nothing, "0", CStr(folder.ID))
    End Function

    ''' <summary>Resolves a path relative to a base folder (its ID or path): id and hash, "0" and "" when none.</summary>
    Public Sub FolderRelativePathToID(baseFolder As String, relativePath As String, unused As String, ByRef id As String, ByRef pathHash As String)
      Dim base As SILFolder = If(IsNumeric(baseFolder), FolderByID(baseFolder), FolderPathToFolder(baseFolder, False, ""))
      Dim folder As SILFolder = Nothing
      If base IsNot Nothing Then folder = FolderPathToFolder(base.Path & "/" & relativePath, False, "")
      id = If(folder Is Nothing, "0", CStr(folder.ID))
      pathHash = If(folder Is Nothing, "", folder.PathHash)
    End Sub

#End Region

#Region "Rights"

    Public Sub FolderBuildFolderPermsIfNeeded()
      ' The rights are read from folderperms as they stand on each call: nothing to build.
    End Sub

    ''' <summary>The caller's rights on the folder as permission bits (every bit for its owner and the organisation's administrators).</summary>
    Public Function FolderGetRelationship(folderID As String) As Integer
      Dim folder As SILFolder = FolderByID(folderID)
      If folder Is Nothing Then Return 0
      If String.Equals(folder.Owner, siGlobs.objUser.Username, StringComparison.OrdinalIgnoreCase) OrElse IsOrgAdmin(siGlobs) Then Return AllRights
      Dim bits As Integer = 0
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT Permission FROM folderperms WHERE FolderID=@p0 AND " & PrincipalSql, folder.ID, siGlobs.objUser.Username).Rows
        bits = bits Or CInt(row(0))
      Next
      Return bits
    End Function

    Public Function FolderUserNiceXMLRelationship(relationship As Integer) As String
      Dim sb As New Text.StringBuilder()
      For Each pair As KeyValuePair(Of String, Integer) In New Dictionary(Of String, Integer) From {{"Admin", 25}, {"Delete", 23}, {"List", 22}, {"Write", 21}, {"Read", 20}, {"Email", 2}, {"Notify", 0}}
        SILUtility.MakeTag(sb, pair.Key, If(SILUtility.BitIsSet(relationship, pair.Value), "1", "0"))
      Next
      Return sb.ToString()
    End Function

    Private Function Allowed(folder As SILFolder, right As String) As Boolean
      If siGlobs.objUser.MayXF(folder, right) Then Return True
      Return Fail(2020, "You may not " & right & " in folder " & folder.Path & ".")
    End Function

    Private Function SetPermission(folderID As String, pathHash As String, userName As String, groupID As Integer, access As Integer) As Boolean
      Dim folder As SILFolder = CheckedFolder(folderID, pathHash)
      If folder Is Nothing OrElse Not Allowed(folder, "admin") Then Return False
      siGlobs.objWrap.Execute("DELETE FROM folderperms WHERE FolderID=@p0 AND Username=@p1 AND GroupID=@p2", folder.ID, userName, groupID)
      siGlobs.objWrap.Execute("INSERT INTO folderperms (FolderID, Username, GroupID, Permission) VALUES (@p0, @p1, @p2, @p3)", folder.ID, userName, groupID, access)
      Return True
    End Function

    Public Function FolderUserAdd(folderID As String, pathHash As String, userName As String, access As Integer, unused As String, b1 As Boolean, b2 As Boolean, b3 As Boolean, b4 As Boolean, x As Object, y As Object, n As Integer) As Boolean
      Return SetPermission(folderID, pathHash, userName, 0, access)
    End Function

    Public Function FolderUserGroupAdd(folderID As String, pathHash As String, groupID As String, access As Integer, b1 As Boolean, b2 As Boolean, x As Object, n As Integer) As Boolean
      Return SetPermission(folderID, pathHash, "", CInt(groupID), access)
    End Function

    ''' <summary>Takes a user's or (kind "group") a group's rights off the folder.</summary>
    Public Function FolderUserDelete(folderID As String, pathHash As String, principal As String, kind As String) As Boolean
      Dim folder As SILFolder = CheckedFolder(folderID, pathHash)
      If folder Is Nothing OrElse Not Allowed(folder, "admin") Then Return False
      If kind = "group" Then
        siGlobs.objWrap.Execute("DELETE FROM folderperms WHERE FolderID=@p0 AND Username='' AND GroupID=@p1", folder.ID, CInt(principal))
      Else
        siGlobs.objWrap.Execute("DELETE FROM folderperms WHERE FolderID=@p0 AND Username=@p1", folder.ID, principal)
      End If
      Return True
    End Function

    Public Function FolderUserList(folderID As Integer) As String
      Return RowsXml(siGlobs.objWrap.Query("SELECT Username, Permission FROM folderperms WHERE FolderID=@p0 AND Username<>'' ORDER BY Username", folderID), "User")
    End Function

    Public Function FolderGroupList(folderID As Integer, s1 As String, s2 As String, s3 As String, s4 As String) As String
      Return RowsXml(siGlobs.objWrap.Query("SELECT p.GroupID, g.Name, p.Permission FROM folderperms p LEFT JOIN usergroups g ON g.ID=p.GroupID WHERE p.FolderID=@p0 AND p.Username='' ORDER BY g.Name", folderID), "Group")
    End Function

#End Region

#Region "Adding, changing and deleting folders"

    ''' <summary>Adds one folder under the parent (a SILFolder, an ID or Nothing for the top); its ID as text, "0" on failure.</summary>
    Public Function FolderAdd(name As String, unused1 As Object, folderType As Object, unused2 As Object, owner As String, notes As String, b1 As Boolean,
                              parent As Object, b2 As Boolean, b3 As Boolean, b4 As Boolean, inheritMode As Object, b5 As Boolean) As String
      Dim parentFolder As SILFolder = If(TypeOf parent Is SILFolder, CType(parent, SILFolder), If(IsNumeric(parent) AndAlso CLng(parent) > 0, FolderByID(parent), Nothing))
      ' A top folder is added for an administrator, or for the anonymous poster of a web form or AS2 message.
      If parentFolder Is Nothing AndAlso Not siGlobs.objUser.IsAnonymous() AndAlso Not IsOrgAdmin(siGlobs) Then Return CStr(CInt(Fail(2020, "Only an administrator may add a top folder.")))
      Return CStr(AddFolder(parentFolder, name, CInt(Val(folderType)), owner, CInt(Val(inheritMode)), 0))
    End Function

    Private Function AddFolder(parent As SILFolder, name As String, folderType As Integer, owner As String, inheritMode As Integer, linkID As Integer) As Integer
      name = If(name, "").Trim()
      If name = "" OrElse name.IndexOfAny("/\".ToCharArray()) >= 0 Then Return CInt(Fail(2850, "'" & name & "' is not a folder name."))
      Dim path As String = If(parent Is Nothing, "", parent.Path.TrimEnd("/"c)) & "/" & name
      If FolderPathToFolder(path, False, "") IsNot Nothing Then Return CInt(Fail(2850, "Folder " & path & " already exists."))
      Dim id As Long = siGlobs.objWrap.Insert("INSERT INTO folders (InstID, ParentID, Name, FolderPath, FolderType, Owner, LinkID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                               siGlobs.objUser.InstID, If(parent Is Nothing, 0, parent.ID), name, path, folderType, If(owner, ""), linkID)
      If parent IsNot Nothing AndAlso inheritMode > 0 Then
        siGlobs.objWrap.Execute("INSERT INTO folderperms (FolderID, Username, GroupID, Permission) SELECT @p0, Username, GroupID, Permission FROM folderperms WHERE FolderID=@p1", id, parent.ID)
      End If
      Return CInt(id)
    End Function

    ''' <summary>Makes the folders of the path that are missing; the last one's ID as text, "0" on failure.</summary>
    Private Function AddByPath(path As String, inheritMode As Integer, folderType As Integer, linkID As Integer) As String
      Dim parent As SILFolder = Nothing
      Dim parts As String() = NormalizePath(path).Substring(1).Split("/"c)
      For i As Integer = 0 To parts.Length - 1
        Dim existing As SILFolder = FolderPathToFolder(If(parent Is Nothing, "", parent.Path) & "/" & parts(i), False, "")
        If existing Is Nothing Then
          If parent Is Nothing AndAlso Not IsOrgAdmin(siGlobs) Then Return CStr(CInt(Fail(2020, "Only an administrator may add a top folder.")))
          If parent IsNot Nothing AndAlso Not Allowed(parent, "write") Then Return "0"
          Dim last As Boolean = i = parts.Length - 1
          Dim id As Integer = AddFolder(parent, parts(i), If(last, folderType, 0), "", inheritMode, If(last, linkID, 0))
          If id = 0 Then Return "0"
          existing = FolderByID(id)
        End If
        parent = existing
      Next
      Return CStr(parent.ID)
    End Function

    Public Function FolderAddByPath(path As String, b1 As Boolean, inheritMode As Integer, x As Object, y As Object, b2 As Boolean, isMailbox As Boolean) As String
      If Not isMailbox Then Return AddByPath(path, inheritMode, 0, 0)
      If MailboxFolder(siGlobs.objUser.Username, path, False) IsNot Nothing Then Return CStr(CInt(Fail(2850, "Mailbox " & path & " already exists.")))
      Dim mailbox As SILFolder = MailboxFolder(siGlobs.objUser.Username, path, True)
      Return If(mailbox Is Nothing, CStr(CInt(Fail(2850, "'" & path & "' is not a mailbox name."))), CStr(mailbox.ID))
    End Function

    Public Function FolderAddVirtualByPath(path As String, targetID As Integer, inheritMode As Integer) As String
      If FolderByID(targetID) Is Nothing Then Return CStr(CInt(Fail(2850, "Folder " & targetID & " was not found.")))
      Return AddByPath(path, inheritMode, 0, targetID)
    End Function

    ''' <summary>The organisation's AS2 top folder, made when missing; its ID as text, "0" on failure.</summary>
    Public Function FolderCheckAddRootAS2Folder() As String
      Dim folder As SILFolder = LoadFolder("fo.InstID=@p0 AND fo.FolderType=@p1", siGlobs.objUser.InstID, SILFolder.TypeAS2Root)
      If folder IsNot Nothing Then Return CStr(folder.ID)
      Return CStr(AddFolder(Nothing, "AS2", SILFolder.TypeAS2Root, "", 0, 0))
    End Function

    Private Function SaveSettings(folderID As Integer, pathHash As String, prefix As String, values As String()) As Boolean
      Dim folder As SILFolder = CheckedFolder(folderID, pathHash)
      If folder Is Nothing OrElse Not Allowed(folder, "admin") Then Return False
      For i As Integer = 0 To values.Length - 1
        SaveSetting(folder.ID, prefix & (i + 1), values(i))
      Next
      Return True
    End Function

    Private Sub SaveSetting(folderID As Integer, name As String, value As String)
      siGlobs.objWrap.Execute("DELETE FROM foldersettings WHERE FolderID=@p0 AND Name=@p1", folderID, name)
      siGlobs.objWrap.Execute("INSERT INTO foldersettings (FolderID, Name, Value) VALUES (@p0, @p1, @p2)", folderID, name, If(value, ""))
    End Sub

    ''' <summary>Keeps the seven maintenance values as settings Maintenance1..7.</summary>
    Public Function FolderChangeMaintenanceSettings(folderID As Integer, pathHash As String, s1 As String, s2 As String, s3 As String, s4 As String, s5 As String, s6 As String, s7 As String, b As Boolean, n As Integer) As Boolean
      Return SaveSettings(folderID, pathHash, "Maintenance", {s1, s2, s3, s4, s5, s6, s7})
    End Function

    ''' <summary>Keeps the eight notification values as settings Notification1..8.</summary>
    Public Function FolderChangeNoteSettings(folderID As Integer, pathHash As String, s1 As String, s2 As String, s3 As String, s4 As String, s5 As String, s6 As String, s7 As String, s8 As String, b As Boolean, n As Integer) As Boolean
      Return SaveSettings(folderID, pathHash, "Notification", {s1, s2, s3, s4, s5, s6, s7, s8})
    End Function

    Public Function FolderChangeSetting(folderID As String, pathHash As String, name As String, value As String) As Boolean
      Dim folder As SILFolder = CheckedFolder(folderID, pathHash)
      If folder Is Nothing OrElse Not Allowed(folder, "admin") Then Return False
      If String.IsNullOrEmpty(name) Then Return Fail(2850, "No setting was named.")
      SaveSetting(folder.ID, name, value)
      Return True
    End Function

    Public Function FolderGetSetting(folderID As String, name As String) As String
      Dim folder As SILFolder = FolderByID(folderID)
      If folder Is Nothing OrElse Not Allowed(folder, "list") Then Return ""
      Return SILUtility.XHTMLClean(If(CStr(siGlobs.objWrap.Scalar("SELECT Value FROM foldersettings WHERE FolderID=@p0 AND Name=@p1", folder.ID, name)), ""))
    End Function

    ''' <summary>Renames the folder (a SILFolder or an ID); the paths of the folders under it follow.</summary>
    Public Function FolderRename(folder As Object, newName As String, b As Boolean, n As Integer, x As Object) As Boolean
      Dim target As SILFolder = If(TypeOf folder Is SILFolder, CType(folder, SILFolder), FolderByID(folder))
      If target Is Nothing Then Return Fail(2850, "The folder was not found.")
      If Not Allowed(target, "admin") Then Return False
      If target.SystemType = 1 Then Return Fail(2020, siGlobs.objI11N.GetMsg(60016))
      newName = If(newName, "").Trim()
      If newName = "" OrElse newName.IndexOfAny("/\".ToCharArray()) >= 0 Then Return Fail(2850, "'" & newName & "' is not a folder name.")
      Dim newPath As String = target.Path.Substring(0, target.Path.LastIndexOf("/"c) + 1) & newName
      If FolderPathToFolder(newPath, False, "") IsNot Nothing Then Return Fail(2850, "Folder " & newPath & " already exists.")
      siGlobs.objWrap.Execute("UPDATE folders SET FolderPath=CONCAT(@p0, SUBSTRING(FolderPath, @p1)) WHERE InstID=@p2 AND FolderPath LIKE @p3",
                              newPath, target.Path.Length + 1, target.InstID, LikeEscape(target.Path) & "/%")
      siGlobs.objWrap.Execute("UPDATE folders SET Name=@p0, FolderPath=@p1 WHERE ID=@p2", newName, newPath, target.ID)
      Return True
    End Function

    ''' <summary>Deletes the folder, the folders under it and their files.</summary>
    Public Function FolderDelete(folderID As Integer, pathHash As String, b1 As Boolean, x As Object, y As Object, b2 As Boolean) As Boolean
      Dim folder As SILFolder = CheckedFolder(folderID, pathHash)
      If folder Is Nothing OrElse Not Allowed(folder, "delete") Then Return False
      Dim ids As New List(Of Integer) From {folder.ID}
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT ID FROM folders WHERE InstID=@p0 AND FolderPath LIKE @p1", folder.InstID, LikeEscape(folder.Path) & "/%").Rows
        ids.Add(CInt(row(0)))
      Next
      For Each id As Integer In ids
        For Each row As DataRow In siGlobs.objWrap.Query("SELECT ID FROM files WHERE FolderID=@p0 AND Deleted=0", id).Rows
          siGlobs.objEngine.fileEngine.RemoveFile(CInt(row(0)))
        Next
        siGlobs.objWrap.Execute("DELETE FROM folderperms WHERE FolderID=@p0", id)
        siGlobs.objWrap.Execute("DELETE FROM foldersettings WHERE FolderID=@p0", id)
        siGlobs.objWrap.Execute("DELETE FROM mailboxitems WHERE FolderID=@p0", id)
        siGlobs.objWrap.Execute("DELETE FROM folders WHERE ID=@p0", id)
      Next
      Return True
    End Function

    ''' <summary>Deletes the listed files, then the listed folders; False when any could not be.</summary>
    Public Function FolderFileListDelete(folderIDs As ArrayList, fileIDs As ArrayList) As Boolean
      Dim allDone As Boolean = True
      For Each id As String In fileIDs
        If Not siGlobs.objEngine.fileEngine.FileDelete(id, True, False) Then allDone = False
      Next
      For Each id As String In folderIDs
        If Not (IsNumeric(id) AndAlso FolderDelete(CInt(id), "", True, Nothing, Nothing, True)) Then allDone = False
      Next
      Return allDone
    End Function

#End Region

#Region "Folder lists and details"

    Private Function FolderRows(where As String, sortKey As String, args As Object()) As DataTable
      Dim order As String = If(LCase(If(sortKey, "")).StartsWith("path"), "fo.FolderPath", If(LCase(If(sortKey, "")) = "id", "fo.ID", "fo.Name"))
      Return siGlobs.objWrap.Query("SELECT " & FolderColumns & " FROM folders fo WHERE " & RightSql & " AND fo.FolderType<>" & SILFolder.TypeMailbox & " AND " & where & " ORDER BY " & order, args)
    End Function

    Public Function FolderGetDetailsXml(folder As Object) As String
      Dim target As SILFolder = If(TypeOf folder Is SILFolder, CType(folder, SILFolder), FolderByID(folder))
      If target Is Nothing Then
        Fail(2850, "The folder was not found.")
        Return ""
      End If
      If Not Allowed(target, "list") Then Return ""
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT " & FolderColumns & ", (SELECT COUNT(*) FROM files fi WHERE fi.FolderID=fo.ID AND fi.Deleted=0) AS FileCount FROM folders fo WHERE fo.ID=@p0", target.ID)
      Return RowsXml(rows, "Folder").Replace("</Folder>", SILUtility.MakeTag("PathHash", target.PathHash) & "</Folder>")
    End Function

    ''' <summary>The folders under the parent path ("" for all) the caller may list, named like the filter; long or short rows.</summary>
    Public Function FolderListSummaryXml(parentPath As String, loadFrom As String, filter As String, sortKey As String, scope As String, s5 As String, longForm As Boolean, b2 As Boolean) As String
      Dim prefix As String = If(String.IsNullOrEmpty(parentPath), "", NormalizePath(parentPath))
      Dim rows As DataTable = FolderRows("fo.FolderPath LIKE @p4 AND fo.Name LIKE @p5", sortKey, RightArgs(siGlobs, 22, LikeEscape(prefix) & "/%", LikeText(filter)))
      If Not longForm Then
        For Each col As String In {"InstID", "ParentID", "Owner", "LinkID", "SystemType"}
          rows.Columns.Remove(col)
        Next
      End If
      Return RowsXml(rows, "Folder")
    End Function

    Public Function SubFolderListSummaryXml(folder As SILFolder, scope As String, b As Boolean) As String
      Return RowsXml(FolderRows("fo.ParentID=@p4", "Name", RightArgs(siGlobs, 22, folder.ID)), "Folder")
    End Function

    ''' <summary>Each listed folder path's folder and the folders under it, as FolderListSummaryXml lists them.</summary>
    Public Function FolderListRecursive(paths As String(), count As Integer, filter As String, sortKey As String) As String
      Dim sb As New Text.StringBuilder()
      For i As Integer = 0 To count - 1
        Dim path As String = NormalizePath(paths(i))
        sb.Append(RowsXml(FolderRows("(fo.FolderPath=@p4 OR fo.FolderPath LIKE @p5) AND fo.Name LIKE @p6", sortKey, RightArgs(siGlobs, 22, path, LikeEscape(path) & "/%", LikeText(filter))), "Folder"))
      Next
      Return sb.ToString()
    End Function

    Public Function FolderListAllForType(folderType As String) As String
      Return RowsXml(FolderRows("fo.FolderType=@p4", "Path", RightArgs(siGlobs, 22, CInt(Val(folderType)))), "Folder")
    End Function

    Public Function FolderListUploadAllowedQuickXML(sortKey As String, s2 As String, s3 As String, s4 As String) As String
      Return RowsXml(siGlobs.objWrap.Query("SELECT fo.ID, fo.Name, fo.FolderPath FROM folders fo WHERE " & RightSql & " AND fo.FolderType<>" & SILFolder.TypeMailbox & " ORDER BY fo.Name", RightArgs(siGlobs, 21)), "Folder")
    End Function

#End Region

#Region "File lists"

    Private Function FileRows(where As String, sortKey As String, args As Object(), Optional bit As Integer = 20) As DataTable
      Return siGlobs.objWrap.Query("SELECT " & FileColumns & " FROM files fi JOIN folders fo ON fo.ID=fi.FolderID WHERE fi.Deleted=0 AND fi.UploadComplete=1 AND " & RightSql & " AND " & where & " ORDER BY " & FileOrder(sortKey), args)
    End Function

    ''' <summary>The files of the folder (only those new to the caller when newOnly), named like the filter.</summary>
    Public Function FolderListFilesInXml(folder As SILFolder, newOnly As Boolean, filter As String, sortKey As String, s3 As String) As String
      If Not Allowed(folder, "list") Then Return ""
      Dim newSql As String = If(newOnly, " AND EXISTS(SELECT 1 FROM newfiletokens nt WHERE nt.FileID=fi.ID AND nt.Username=@p1)", "")
      Return RowsXml(FileRows("fi.FolderID=@p4 AND fi.OriginalFilename LIKE @p5" & newSql, sortKey, RightArgs(siGlobs, 22, folder.ID, LikeText(filter))), "File")
    End Function

    Public Function FolderListFilesInShort(folder As SILFolder, sortKey As String, s2 As String) As String
      If Not Allowed(folder, "list") Then Return ""
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT fi.ID, fi.OriginalFilename FROM files fi WHERE fi.FolderID=@p0 AND fi.Deleted=0 AND fi.UploadComplete=1 ORDER BY " & FileOrder(sortKey), folder.ID)
      Return RowsXml(rows, "File")
    End Function

    ''' <summary>Names, sizes and dates of the folder's files.</summary>
    Public Function FolderFileList(folderID As Integer, folder As SILFolder, sortKey As String, filter As String, scope As String, x As Object, y As Object) As String
      If Not Allowed(folder, "list") Then Return ""
      Return RowsXml(siGlobs.objWrap.Query("SELECT fi.OriginalFilename AS Name, fi.FileSize AS Size, fi.UploadStamp AS Date FROM files fi WHERE fi.FolderID=@p0 AND fi.Deleted=0 AND fi.UploadComplete=1 AND fi.OriginalFilename LIKE @p1 ORDER BY " & FileOrder(sortKey), folderID, LikeText(filter)), "File")
    End Function

    ''' <summary>Files the caller may read in any folder, named like the filter (new ones only when newOnly).</summary>
    Public Function FolderListFilesAny(newOnly As Boolean, filter As String, sortKey As String, s3 As String, s4 As String) As String
      Dim newSql As String = If(newOnly, " AND EXISTS(SELECT 1 FROM newfiletokens nt WHERE nt.FileID=fi.ID AND nt.Username=@p1)", "")
      Return RowsXml(FileRows("fi.OriginalFilename LIKE @p4" & newSql, sortKey, RightArgs(siGlobs, 20, LikeText(filter))), "File")
    End Function

    ''' <summary>Files in the folder (and, with includeSubfolders "1", those under it) whose names fit the wildcard.</summary>
    Public Function FolderFindFiles(folderPath As String, namePattern As String, includeSubfolders As String, sortKey As String, s5 As String, s6 As String) As String
      Dim path As String = NormalizePath(folderPath)
      Dim under As String = If(SILUtility.StrToBool(includeSubfolders) OrElse path = "/", " OR fo.FolderPath LIKE @p6", "")
      Return RowsXml(FileRows("(fo.FolderPath=@p4" & under & ") AND fi.OriginalFilename LIKE @p5", sortKey, RightArgs(siGlobs, 20, path, WildcardLike(namePattern), LikeEscape(path.TrimEnd("/"c)) & "/%")), "File")
    End Function

    ''' <summary>Files whose folder path fits the folder wildcard and whose names fit the name wildcard.</summary>
    Public Function FolderFindFilesInWildcardPath(folderPattern As String, namePattern As String, s3 As String, sortKey As String, s5 As String, s6 As String, s7 As String) As String
      Return RowsXml(FileRows("fo.FolderPath LIKE @p4 AND fi.OriginalFilename LIKE @p5", sortKey, RightArgs(siGlobs, 20, WildcardLike(NormalizePath(folderPattern)), WildcardLike(namePattern))), "File")
    End Function

    ''' <summary>Files new to the caller in the folders the caller may read.</summary>
    Public Function FolderListNewUploads(filter As String, sortKey As String, s3 As String, s4 As String, s5 As String, n As Integer) As String
      Return FolderListFilesAny(True, filter, sortKey, s3, s4)
    End Function

    ''' <summary>Files new to the caller in web-post folders.</summary>
    Public Function FolderListNewWebPosts(filter As String, sortKey As String, s3 As String, s4 As String) As String
      Return RowsXml(FileRows("fo.FolderType IN (@p4, @p5) AND fi.OriginalFilename LIKE @p6 AND EXISTS(SELECT 1 FROM newfiletokens nt WHERE nt.FileID=fi.ID AND nt.Username=@p1)", sortKey,
                              RightArgs(siGlobs, 20, SILFolder.TypeWebpost, SILFolder.TypeAS2Partner, LikeText(filter))), "File")
    End Function

    ''' <summary>The folder with this ID (its details) and its files.</summary>
    Public Function FolderViewFiles(folderID As String, sortKey As String, listNew As String, s4 As String, usage As String) As String
      Dim folder As SILFolder = FolderByID(folderID)
      If folder Is Nothing Then
        Fail(2850, "Folder " & folderID & " was not found.")
        Return ""
      End If
      Dim details As String = FolderGetDetailsXml(folder)
      If details = "" Then Return ""
      Return details & FolderListFilesInXml(folder, SILUtility.StrToBool(listNew), "", sortKey, "")
    End Function

#End Region

  End Class

End Namespace
