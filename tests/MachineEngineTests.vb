Imports System.IO
Imports System.IO.Compression
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Dto
Imports Xunit

''' <summary>
''' The engine members behind machine.aspx's folder, file and message transactions, called as
''' ProcessXMLRequest calls them (the transactions themselves answer 3400: no licence).
''' </summary>
Public Class MachineEngineTests

  ''' <summary>
  ''' Calling any shared member, including SignedOn from FilesTests, runs this constructor first. It
  ''' sets the web root and connection string variables; DMZ_DBPORT and DMZ_DB override port 3307
  ''' and database dmz.
  ''' </summary>
  Shared Sub New()
    Environment.SetEnvironmentVariable("DMZ_WebRoot", Path.Combine(Web.Root, "src"))
    Environment.SetEnvironmentVariable("DMZ_ConnectionString", "Server=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("DMZ_DBPORT"), "3307") &
      ";Database=" & If(Environment.GetEnvironmentVariable("DMZ_DB"), "dmz") & ";Uid=dmz;Pwd=;CharSet=utf8mb4;")
  End Sub

  Private Shared Function Unique() As String
    ' 10 hex characters of a GUID keep user, group and folder names distinct across tests and
    ' runs.
    Return Guid.NewGuid().ToString("N").Substring(0, 10)
  End Function

  ''' <summary>A user of the default organisation; answers his user name.</summary>
  Private Shared Function MakeUser(permission As Integer, Optional login As String = Nothing, Optional email As String = "") As String
    ' The login defaults to "mt" plus a unique part. The user name is "1-" plus the login in
    ' organisation 1, the permission level goes to the Permission column, and the login doubles as
    ' the real name.
    login = If(login, "mt" & Unique())
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Email) VALUES (CONCAT('1-', @p0), @p0, 1, @p1, @p0, @p2)", login, permission, email)
    Return "1-" & login
  End Function

  Friend Shared Function SignedOn(username As String) As SILGlobals
    ' InitGlobals runs with no arguments before InitVariables; ActAs must then return True, or the
    ' test fails here rather than later.
    Dim g As New SILGlobals()
    g.InitGlobals(Nothing, Nothing, Nothing)
    g.InitVariables()
    Assert.True(g.objUser.ActAs(username, ""))
    Return g
  End Function

  Private Shared Function MakeGroup(ParamArray members As String()) As String
    Dim name As String = "mg" & Unique()
    ' The group is created in organisation 1, and its ID comes from LAST_INSERT_ID in the same
    ' batch. Each member gets one groupmembers row, and the name is returned because callers look
    ' the group up by name.
    Dim id As Long = CLng(Web.Sql("INSERT INTO usergroups (InstID, Name) VALUES (1, @p0); SELECT LAST_INSERT_ID()", name))
    For Each member As String In members
      Web.Sql("INSERT INTO groupmembers (GroupID, Username) VALUES (@p0, @p1)", id, member)
    Next
    Return name
  End Function

  <Fact>
  Public Sub FolderRightsGivenByLettersToAUserOrAGroupDecideWhoMayListReadAndChange()
    ' A permission of 30 lets the admin create folders; users at 10 cannot, and their
    ' FolderAddByPath answers "0".
    Dim admin As String = MakeUser(30), alice As String = MakeUser(10), bob As String = MakeUser(10)
    Dim fe As FolderEngine = SignedOn(admin).objEngine.folderEngine
    Dim top As String = "/mt" & Unique()
    ' FolderAddByPath creates both the top folder and Sub; "0" would mean failure.
    Assert.NotEqual("0", fe.FolderAddByPath(top & "/Sub", False, 2, Nothing, Nothing, True, False))
    Dim folder As SILFolder = fe.FolderPathToFolder(top & "/Sub", False, "")
    Assert.Equal(CStr(folder.ID), fe.FolderPathToID(top & "/Sub", Nothing, False, True))
    ' folderaccessadduser with "RL"; a wrong path hash is refused.
    Dim readList As Integer = SILUtility.BitsAdd(SILUtility.BitsAdd(0, 20), 22)
    ' The path hash "0000" is refused, while the folder's own PathHash is accepted.
    Assert.False(fe.FolderUserAdd(CStr(folder.ID), "0000", alice, readList, "", False, True, False, False, Nothing, Nothing, 0))
    Assert.True(fe.FolderUserAdd(CStr(folder.ID), folder.PathHash, alice, readList, "", False, True, False, False, Nothing, Nothing, 0))
    Dim groupID As String = SignedOn(admin).objEngine.userGroupEngine.UserGroupNameToID(MakeGroup(bob))
    ' The group gets only bit 22, the list right.
    Assert.True(fe.FolderUserGroupAdd(CStr(folder.ID), folder.PathHash, groupID, SILUtility.BitsAdd(0, 22), True, False, Nothing, 0))
    Assert.Contains("<Username>" & alice & "</Username>", fe.FolderUserList(folder.ID))

    Dim a As SILGlobals = SignedOn(alice)
    Assert.Contains("<Name>Sub</Name>", a.objEngine.folderEngine.FolderGetDetailsXml(folder))
    ' Alice's relationship shows Read 1 and Email 0.
    Assert.Contains("<Read>1</Read><Email>0</Email>", a.objEngine.folderEngine.FolderUserNiceXMLRelationship(a.objEngine.folderEngine.FolderGetRelationship(CStr(folder.ID))))
    ' Alice may read but not rename: she is refused with error 2020.
    Assert.False(a.objEngine.folderEngine.FolderRename(folder, "Other", False, -1, Nothing))
    Assert.Equal(2020, a.objEngine.ErrorCode)
    Assert.Equal("0", a.objEngine.folderEngine.FolderAddByPath("/mt" & Unique(), False, 2, Nothing, Nothing, True, False))
    ' Bob lists through his group but may not read.
    Dim rel As Integer = SignedOn(bob).objEngine.folderEngine.FolderGetRelationship(CStr(folder.ID))
    ' Bob's relationship comes through his group, with the list bit set and the read bit clear.
    Assert.True(SILUtility.BitIsSet(rel, 22) AndAlso Not SILUtility.BitIsSet(rel, 20))

    Assert.True(fe.FolderUserDelete(CStr(folder.ID), folder.PathHash, alice, "user"))
    ' Once Alice is removed from the folder, her details come back empty.
    Assert.Equal("", SignedOn(alice).objEngine.folderEngine.FolderGetDetailsXml(folder))
  End Sub

  <Fact>
  Public Sub FilesAreCopiedMovedRenamedBundledAndDeletedWithinRightsAndPathHashes()
    Dim admin As String = MakeUser(30)
    Dim g As SILGlobals = SignedOn(admin)
    Dim fe As FolderEngine = g.objEngine.folderEngine, fi As FileEngine = g.objEngine.fileEngine
    Dim top As String = "/mt" & Unique()
    Dim folderA As SILFolder = SILFolder.FromID(g, fe.FolderAddByPath(top & "/A", False, 0, Nothing, Nothing, True, False))
    Dim folderB As SILFolder = SILFolder.FromID(g, fe.FolderAddByPath(top & "/B", False, 0, Nothing, Nothing, True, False))
    Dim fileID As Integer
    ' FileSaveBuffer stores the five characters "hello" as a.txt, answers 40 and fills fileID.
    Assert.Equal(40, fi.FileSaveBuffer(folderA.ID, "", "", "0", "0", "", 5, "a.txt", "127.0.0.1", "hello", fileID))

    ' A copy with a wrong path hash answers "0".
    Assert.Equal("0", fi.FileCopy(CStr(fileID), folderB.ID, "0000", "", "", True, False, ""))
    Dim copyID As String = fi.FileCopy(CStr(fileID), folderB.ID, folderB.PathHash, "b.txt", "", True, False, "")
    Assert.Equal(copyID, fi.FilePathToID(top & "/B/b.txt"))
    Dim contents As String = Nothing
    ' The count of 2 covers the first two IDs. With more than one file, the buffer is a zip whose
    ' entries are named after the files, turned back into bytes through ByteChars.
    Assert.True(fi.FileINLISTReadBuffer({CStr(fileID), copyID, Nothing}, 2, "0", "", "", "", contents))
    Using zip As New ZipArchive(New MemoryStream(SILUtility.ByteChars.GetBytes(contents)))
      Assert.Equal({"a.txt", "b.txt"}, zip.Entries.Select(Function(e) e.Name).ToArray())
    End Using

    Assert.True(fi.FileRename(copyID, CStr(folderB.ID), folderB.PathHash, "c.txt", -1, Nothing))
    Assert.True(fi.FileMove(copyID, folderA.ID, folderA.PathHash, "", ""))
    Assert.Equal(copyID, fi.FilePathToID(top & "/A/c.txt"))
    ' A single file comes back as its plain contents, not as a zip.
    Assert.True(fi.FileINLISTReadBuffer({copyID}, 1, "0", "", "", "", contents))
    Assert.Equal("hello", contents)
    Assert.Contains("<OriginalFilename>c.txt</OriginalFilename>", fe.FolderListFilesInXml(folderA, False, "c.", "Name", ""))
    ' A new user at permission 10 with no rights on the folder cannot read the file.
    Assert.False(SignedOn(MakeUser(10)).objEngine.fileEngine.FileINLISTReadBuffer({copyID}, 1, "0", "", "", "", contents))

    ' The delete through folder B is refused because the file has moved to A; the delete through A
    ' succeeds.
    Assert.False(fi.FileDelete(copyID, CStr(folderB.ID), folderB.PathHash, True, False))
    Assert.True(fi.FileDelete(copyID, CStr(folderA.ID), folderA.PathHash, True, False))
    Assert.Equal("", fi.FilePathToID(top & "/A/c.txt"))
  End Sub

  <Fact>
  Public Sub RenamingOrDeletingAFolderCarriesTheFoldersAndFilesUnderIt()
    Dim g As SILGlobals = SignedOn(MakeUser(30))
    Dim fe As FolderEngine = g.objEngine.folderEngine
    Dim top As String = "/mt" & Unique()
    Dim inner As SILFolder = SILFolder.FromID(g, fe.FolderAddByPath(top & "/Mid/Inner", False, 0, Nothing, Nothing, True, False))
    Dim fileID As Integer
    g.objEngine.fileEngine.FileSaveBuffer(inner.ID, "", "", "0", "0", "", 1, "x.txt", "", "x", fileID)
    ' Renaming Mid moves Inner's path with it, and the old path then answers "0".
    Assert.True(fe.FolderRename(fe.FolderPathToFolder(top & "/Mid", False, ""), "Renamed", False, -1, Nothing))
    Assert.Equal(CStr(inner.ID), fe.FolderPathToID(top & "/Renamed/Inner", Nothing, False, True))
    Assert.Equal("0", fe.FolderPathToID(top & "/Mid/Inner", Nothing, False, True))
    Dim topFolder As SILFolder = fe.FolderPathToFolder(top, False, "")
    ' Deleting the top folder removes Inner too; the file's row stays and is marked Deleted 1.
    Assert.True(fe.FolderDelete(topFolder.ID, topFolder.PathHash, True, Nothing, Nothing, True))
    Assert.Null(SILFolder.FromID(g, CStr(inner.ID)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT Deleted FROM files WHERE ID=@p0", fileID)))
  End Sub

  <Fact>
  Public Sub APostedPackageReachesUsersGroupsAndAddressesAndOnlyItsSenderMayRecallIt()
    Dim prefix As String = "mt" & Unique()
    Dim sender As String = MakeUser(10), alice As String = MakeUser(10, prefix & "a", "alice@example.com"), bob As String = MakeUser(10, prefix & "b")
    Dim group As String = MakeGroup(bob)
    Dim me1 As MsgEngine = SignedOn(sender).objEngine.msgEngine
    Dim matches As Integer
    ' The prefix matches both Alice and Bob, so matches is 2; the prefix plus "a" matches only
    ' Alice.
    me1.MsgUserLookup(prefix, "user", "", matches, Nothing)
    Assert.Equal(2, matches)
    me1.MsgUserLookup(prefix & "a", "user", "", matches, Nothing)
    Assert.Equal(1, matches)

    Dim list As New SILMsgRecipientList(), notList As New SILMsgRecipientList()
    ' An unknown name makes the lookup fail.
    Assert.False(me1.MsgGetRecipientListFromString("nobody" & Unique(), list, True, notList, sender))
    list = New SILMsgRecipientList()
    ' Commas and semicolons separate entries, and "group:" expands to the group's members. A bare
    ' address gives an entry with an empty user name.
    Assert.True(me1.MsgGetRecipientListFromString(prefix & "a, group:" & group & "; guest@example.com", list, True, notList, sender))
    Assert.Equal({alice, bob, ""}, list.Select(Function(r) r.Username).ToArray())
    ' CleanedMessage removes the script, so the stored body is only <b>x</b>.
    Dim id As Long = me1.MsgPost("Hi", list, "", New CleanedMessage("<b>x</b><script>bad()</script>", True), "", "0", "", "0", "0", "0", "0", "", False, True, False, Nothing, True, notList, sender)
    Assert.True(id > 0)
    ' Bob (no address) is not notified; Alice and the guest are, the guest with an access code.
    Assert.Equal(2L, CLng(Web.Sql("SELECT COUNT(*) FROM notifications WHERE PkgID=@p0", id)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM guestfileaccess WHERE PkgID=@p0 AND EmailAddr='guest@example.com'", id)))

    Dim b As MsgEngine = SignedOn(bob).objEngine.msgEngine
    ' Bob has one new message, and reading it brings his new count to 0.
    Assert.Equal(1, b.MsgCountNew())
    Dim xml As String = b.MsgGetMessage(CStr(id), True, "", bob, True, False, True, True, False)
    Assert.Contains("<![CDATA[<b>x</b>]]>", xml)
    Assert.Equal(0, b.MsgCountNew())
    ' Only the sender may recall. After the recall, Alice has no new message and gets an empty
    ' answer for it.
    Assert.False(b.MsgRecall(CStr(id), ""))
    Assert.True(me1.MsgRecall(CStr(id), ""))
    Assert.Equal(0, SignedOn(alice).objEngine.msgEngine.MsgCountNew())
    Assert.Equal("", SignedOn(alice).objEngine.msgEngine.MsgGetMessage(CStr(id), True, "", "", True, False, True, True, False))
  End Sub

  <Fact>
  Public Sub DraftsMoveBetweenTheOwnersMailboxesToTrashAndAreDeleted()
    Dim owner As String = MakeUser(10)
    Dim g As SILGlobals = SignedOn(owner)
    Dim me1 As MsgEngine = g.objEngine.msgEngine
    ' Saving with an empty ID creates the draft and answers its ID. Saving again with that ID
    ' updates the same draft, while another user saving into the owner's drafts gets "0".
    Dim draft As String = me1.MsgSaveAsDraft("", "Draft", "", "", "", "", New CleanedMessage("body", True), "", "", "", "", "0", "0", "0", "0", "")
    Assert.Equal(draft, me1.MsgSaveAsDraft(draft, "Draft 2", "", "", "", "", New CleanedMessage("body", True), "", "", "", "", "0", "0", "0", "0", owner))
    Assert.Equal("0", SignedOn(MakeUser(10)).objEngine.msgEngine.MsgSaveAsDraft("", "x", "", "", "", "", New CleanedMessage("", True), "", "", "", "", "0", "0", "0", "0", owner))
    Dim drafts As SILFolder = g.objEngine.folderEngine.FolderPathToFolder("Drafts", False, owner)
    ' Drafts is a mailbox of system type 1, and it cannot be renamed.
    Assert.True(drafts.IsMailbox AndAlso drafts.SystemType = 1)
    Assert.False(g.objEngine.folderEngine.FolderRename(drafts, "Old", False, -1, Nothing))
    Assert.Contains("<Subject>Draft 2</Subject>", me1.MsgList(drafts.ID, "", "", owner, True, True))

    ' Projects is created with the last argument True, which makes it a mailbox that the draft can
    ' move into.
    Dim projects As String = g.objEngine.folderEngine.FolderAddByPath("Projects", False, 2, Nothing, Nothing, True, True)
    Assert.True(me1.MsgMove(draft, CStr(drafts.ID), projects, owner, True))
    Assert.True(me1.MsgINLISTTrash({draft}, {projects}))
    Dim trash As SILFolder = g.objEngine.folderEngine.FolderPathToFolder("Trash", False, "")
    ' The trashed draft is listed in Trash; INLISTDelete then removes it, so a later MsgDelete
    ' fails.
    Assert.Contains("<ID>" & draft & "</ID>", me1.MsgList(trash.ID, "", "", owner, True, True))
    Assert.True(me1.MsgINLISTDelete({draft}, {}))
    Assert.False(me1.MsgDelete(draft, "", owner, True))
  End Sub

  <Fact>
  Public Sub MessageSettingsAreKeptAndFeedTheSendAsSession()
    Dim owner As String = MakeUser(10, Nothing, "o@example.com")
    Dim g As SILGlobals = SignedOn(owner)
    ' "x" as the download limit is refused with error 2850. ClearError resets the error before the
    ' valid call, whose 7 and 3 read back as the default expiration and download limit.
    g.objEngine.userEngine.UserSetMsgSettings("1", "0", "7", "x")
    Assert.Equal(2850, g.objEngine.ErrorCode)
    g.objEngine.ClearError()
    g.objEngine.userEngine.UserSetMsgSettings("1", "0", "7", "3")
    Assert.Contains("<MsgDefaultExpiration>7</MsgDefaultExpiration><MsgDefaultDownloadLimit>3</MsgDefaultDownloadLimit>", g.objEngine.userEngine.UserGetMsgSettingsXML())
  End Sub

End Class
