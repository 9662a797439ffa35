' STAND-IN (part of the message engine stand-in, see MsgEngine.vb): the msgEngine members behind
' machine.aspx's message transactions. A user's copy of a package is a mailboxitems row in one of
' his mailboxes (folders of type mailbox: Inbox, Sent, Drafts, Templates, Trash and his own);
' notifications are recorded in the notifications table, not mailed.
Imports System.IO
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class MsgEngine

    Private ReadOnly Property Caller As String
      Get
        Return siGlobs.objUser.Username
      End Get
    End Property

    Private Function Box(owner As String, name As String) As SILFolder
      Return Parent.folderEngine.MailboxFolder(owner, name, True)
    End Function

    Private Sub PlaceItem(pkgID As Long, owner As String, boxName As String, isNew As Boolean)
      Wrap.Execute("INSERT INTO mailboxitems (PkgID, FolderID, Username, IsNew) VALUES (@p0, @p1, @p2, @p3)", pkgID, Box(owner, boxName).ID, owner, If(isNew, 1, 0))
    End Sub

    ''' <summary>The user sent the package, or is one of its recipients or holds a copy of it and it is not recalled.</summary>
    Private Function CanAccess(pkgID As String, user As String) As Boolean
      If Not IsNumeric(pkgID) Then Return False
      Return Wrap.Scalar("SELECT 1 FROM packages p WHERE p.ID=@p0 AND (p.Sender=@p1 OR p.Recalled=0 AND (EXISTS(SELECT 1 FROM recipients r WHERE r.PkgID=p.ID AND r.Username=@p1) OR " &
                         "EXISTS(SELECT 1 FROM mailboxitems m WHERE m.PkgID=p.ID AND m.Username=@p1)))", CInt(pkgID), If(user, "")) IsNot Nothing
    End Function

    Private Function Refuse(pkgID As String) As Boolean
      Parent.SetError(2850, siGlobs.objI11N.GetMsg(60049, pkgID))
      Return False
    End Function

    ''' <summary>" IN (@pN, ...)" for the numeric IDs, added to args; " IN (NULL)" when there are none.</summary>
    Private Shared Function InSql(ids As IEnumerable(Of String), args As List(Of Object)) As String
      Dim names As New List(Of String)
      For Each id As String In ids
        If IsNumeric(id) Then
          names.Add("@p" & args.Count)
          args.Add(CInt(id))
        End If
      Next
      Return " IN (" & If(names.Count = 0, "NULL", String.Join(", ", names)) & ")"
    End Function

    Private Function UserRow(username As String) As DataRow
      Dim rows As DataTable = Wrap.Query("SELECT Username, LoginName, RealName, Email FROM users WHERE Username=@p0 AND Deleted=0", If(username, ""))
      Return If(rows.Rows.Count = 0, Nothing, rows.Rows(0))
    End Function

#Region "Recipients"

    Private Sub AddUser(row As DataRow, field As String, list As SILMsgRecipientList)
      Dim username As String = CStr(row("Username"))
      If list.Exists(Function(r) String.Equals(r.Username, username, StringComparison.OrdinalIgnoreCase)) Then Return
      list.Add(New SILMsgRecipientList.Recipient With {.Kind = "user", .Name = CStr(row("LoginName")), .Username = username, .FullName = CStr(row("RealName")), .Email = CStr(row("Email")), .Field = field})
    End Sub

    ''' <summary>Adds the entry's users (a user by login or user name or address, a group's members, or a bare address).</summary>
    Private Function AddRecipients(entry As String, field As String, list As SILMsgRecipientList) As Boolean
      Dim parts As String() = SILUtility.SplitUserlistEntry(entry.Trim())
      Dim name As String = parts(2).Trim()
      Dim rows As DataTable
      If parts(1) = "group" Then
        rows = Wrap.Query("SELECT u.Username, u.LoginName, u.RealName, u.Email FROM usergroups g JOIN groupmembers m ON m.GroupID=g.ID JOIN users u ON u.Username=m.Username " &
                          "WHERE g.InstID=@p0 AND g.Name=@p1 AND u.Deleted=0", siGlobs.objUser.InstID, name)
        If Parent.userGroupEngine.UserGroupNameToID(name) = "0" Then Return Refuse(entry)
      Else
        rows = Wrap.Query("SELECT Username, LoginName, RealName, Email FROM users WHERE InstID=@p0 AND Deleted=0 AND (LoginName=@p1 OR Username=@p1 OR Email=@p1) ORDER BY LoginName=@p1 DESC LIMIT 1", siGlobs.objUser.InstID, name)
        If rows.Rows.Count = 0 Then
          If Not SILUtility.isValidEmail(name, False) Then
            Parent.SetError(2850, "Unknown recipient '" & entry & "'.")
            Return False
          End If
          If Not list.Exists(Function(r) String.Equals(r.Email, name, StringComparison.OrdinalIgnoreCase)) Then
            list.Add(New SILMsgRecipientList.Recipient With {.Kind = "email", .Name = name, .Email = name, .Field = field})
          End If
        End If
      End If
      For Each row As DataRow In rows.Rows
        AddUser(row, field, list)
      Next
      Return True
    End Function

    ''' <summary>
    ''' Parses the recipients (comma or semicolon between entries) into list; those that get no
    ''' notification (all when notify is off, else those without an address) also into notList.
    ''' </summary>
    Public Function MsgGetRecipientListFromString(text As String, ByRef list As SILMsgRecipientList, notify As Boolean, ByRef notList As SILMsgRecipientList, sender As String) As Boolean
      If list Is Nothing Then list = New SILMsgRecipientList()
      If notList Is Nothing Then notList = New SILMsgRecipientList()
      For Each entry As String In If(text, "").Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If entry.Trim() <> "" AndAlso Not AddRecipients(entry, "to", list) Then Return False
      Next
      If list.Count = 0 Then
        Parent.SetError(2850, "The package has no recipients.")
        Return False
      End If
      For Each r As SILMsgRecipientList.Recipient In list
        If Not notify OrElse r.Email = "" Then notList.Add(r)
      Next
      Return True
    End Function

#End Region

#Region "Sending"

    Private Function BodyOf(body As String, message As CleanedMessage) As String
      If message IsNot Nothing AndAlso message.Value <> "" Then Return message.Value
      Return SILUtility.XHTMLClean(If(body, ""), False)
    End Function

    ''' <summary>
    ''' Sends a package from sender: a copy in each user recipient's Inbox and in the sender's Sent,
    ''' a guest access code for each bare address, a notification recorded for each recipient not in
    ''' notList. The new package's ID, 0 on failure.
    ''' </summary>
    Public Function MsgPost(subject As String, recips As SILMsgRecipientList, body As String, message As CleanedMessage, customFieldFolderIDs As String, bcc As String, cc As String,
                            embargoUntil As String, downloadLimit As String, expiration As String, isPrivate As String, s12 As String, b13 As Boolean, deleteFromSent As Boolean,
                            linkInNote As Boolean, x As Object, notify As Boolean, notList As SILMsgRecipientList, sender As String) As Long
      If Not message.IsSafe Then
        Parent.SetError(4400, siGlobs.objI11N.GetMsg(60048))
        Return 0
      End If
      Dim from As DataRow = UserRow(sender)
      If from Is Nothing Then
        Parent.SetError(2850, siGlobs.objI11N.GetMsg(60001))
        Return 0
      End If
      Dim all As New SILMsgRecipientList()
      all.AddRange(recips)
      For Each extra As String() In {New String() {cc, "cc"}, New String() {bcc, "bcc"}}
        If extra(0) <> "" AndAlso extra(0) <> "0" Then
          For Each entry As String In extra(0).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If Not AddRecipients(entry, extra(1), all) Then Return 0
          Next
        End If
      Next
      Dim pkgID As Long = Wrap.Insert("INSERT INTO packages (InstID, Sender, SenderName, SenderEmail, Subject, Body, Cc, Bcc, CustomFields, Expiration, DownloadLimit, EmbargoUntil, IsPrivate, DeleteFromSent) " &
        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)", siGlobs.objUser.InstID, sender, CStr(from("RealName")), CStr(from("Email")),
        SILUtility.XHTMLUnClean(If(subject, "")), BodyOf(body, message), If(cc, ""), If(bcc, ""), If(customFieldFolderIDs, ""), CInt(Val(expiration)), CInt(Val(downloadLimit)), If(embargoUntil, ""),
        If(SILUtility.StrToBool(isPrivate), 1, 0), If(deleteFromSent, 1, 0))
      For Each r As SILMsgRecipientList.Recipient In all
        Wrap.Execute("INSERT INTO recipients (PkgID, Username, Name, Email, Field) VALUES (@p0, @p1, @p2, @p3, @p4)", pkgID, r.Username, If(r.FullName <> "", r.FullName, r.Name), r.Email, r.Field)
        Dim password As String = ""
        If r.Kind = "user" Then
          PlaceItem(pkgID, r.Username, "Inbox", True)
        Else
          password = SILUtility.MakeRandomPassword(r.Email, 10, 2)
          Dim code As String = MsgMakeAccessCode()
          Wrap.Execute("INSERT INTO guestfileaccess (AccessCode, ValidationCode, InstID, PkgID, EmailAddr) VALUES (@p0, @p1, @p2, @p3, @p4)",
                       code, MsgMakeGuestFileValidationCode(code, password), siGlobs.objUser.InstID, pkgID, r.Email)
          password = vbCrLf & "Access code: " & code & vbCrLf & "Password: " & password
        End If
        If notify AndAlso r.Email <> "" AndAlso Not notList.Exists(Function(n) n Is r OrElse (n.Email = r.Email AndAlso n.Username = r.Username)) Then
          Wrap.Execute("INSERT INTO notifications (PkgID, Email, Subject, Body) VALUES (@p0, @p1, @p2, @p3)", pkgID, r.Email, SILUtility.XHTMLUnClean(If(subject, "")),
                       MsgGetNewPackageNotification(CStr(pkgID), subject, body, recips, deleteFromSent, message.Value, 0, sender) & password)
        End If
      Next
      PlaceItem(pkgID, sender, "Sent", False)
      Return pkgID
    End Function

    ''' <summary>The text that tells a recipient of the new package (format 1: HTML, else plain text).</summary>
    Public Function MsgGetNewPackageNotification(pkgID As String, subject As String, body As String, recips As SILMsgRecipientList, b As Boolean, text As String, format As Integer, sender As String) As String
      Dim from As DataRow = UserRow(sender)
      Dim who As String = If(from Is Nothing, sender, CStr(from("RealName")) & " <" & CStr(from("Email")) & ">")
      Dim link As String = siGlobs.objUser.InstBaseURL.TrimEnd("/"c) & "/human.aspx"
      Dim lines As String() = {who & " has sent you a secure package (" & pkgID & ").", "Subject: " & SILUtility.XHTMLUnClean(If(subject, "")), "Sign on to read it: " & link}
      If format = 1 Then Return "<p>" & String.Join("</p><p>", lines.Select(Function(l) SILUtility.XHTMLClean(l))) & "</p>"
      Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>Saves a draft in the owner's Drafts (a new one, or the owner's draft msgID); its ID as text, "0" on failure.</summary>
    Public Function MsgSaveAsDraft(msgID As String, subject As String, encryptionMethod As String, fileFolder As String, customFieldList As String, text As String, message As CleanedMessage,
                                   customField As String, bcc As String, cc As String, embargoUntil As String, downloadLimit As String, expiration As String, notifyOnExpire As String,
                                   requestReceipt As String, owner As String) As String
      If String.IsNullOrEmpty(owner) Then owner = Caller
      If Not siGlobs.objUser.MayXUser(owner, siGlobs.objUser.InstID, "sendas", 10) Then
        Parent.SetError(2020, siGlobs.objI11N.GetMsg(30489))
        Return "0"
      End If
      Dim from As DataRow = UserRow(owner)
      If from Is Nothing Then
        Parent.SetError(2850, siGlobs.objI11N.GetMsg(60001))
        Return "0"
      End If
      Dim values As Object() = {SILUtility.XHTMLUnClean(If(subject, "")), BodyOf(text, message), If(cc, ""), If(bcc, ""), SILUtility.DelimitAppend(If(customFieldList, ""), If(customField, ""), ","),
        CInt(Val(expiration)), CInt(Val(downloadLimit)), If(embargoUntil, ""), If(SILUtility.StrToBool(requestReceipt), 1, 0), If(SILUtility.StrToBool(notifyOnExpire), 1, 0), owner}
      Const columns As String = "Subject=@p0, Body=@p1, Cc=@p2, Bcc=@p3, CustomFields=@p4, Expiration=@p5, DownloadLimit=@p6, EmbargoUntil=@p7, RequestReceipt=@p8, NotifyOnExpire=@p9"
      If IsNumeric(msgID) AndAlso CLng(msgID) > 0 Then
        If Wrap.Execute("UPDATE packages SET " & columns & " WHERE ID=@p11 AND Sender=@p10 AND IsDraft=1", values.Concat({CObj(CInt(msgID))}).ToArray()) = 0 Then
          Refuse(msgID)
          Return "0"
        End If
        Return CStr(CInt(msgID))
      End If
      Dim pkgID As Long = Wrap.Insert("INSERT INTO packages (InstID, Sender, SenderName, SenderEmail, IsDraft) VALUES (@p0, @p1, @p2, @p3, 1)", siGlobs.objUser.InstID, owner, CStr(from("RealName")), CStr(from("Email")))
      Wrap.Execute("UPDATE packages SET " & columns & " WHERE ID=@p11", values.Concat({CObj(pkgID)}).ToArray())
      PlaceItem(pkgID, owner, "Drafts", False)
      Return CStr(pkgID)
    End Function

    ''' <summary>Keeps what was composed so far in the user's temporary file (msgtemp/user.txt under the data folder): the subject, a line end, the body.</summary>
    Public Sub MsgSaveToTempFile(subject As String, body As String)
      Dim folder As String = Path.Combine(SystemSettings.FilesBaseDir, "msgtemp")
      Directory.CreateDirectory(folder)
      File.WriteAllText(Path.Combine(folder, SILUtility.CustomClean("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.", Caller) & ".txt"), If(subject, "") & vbLf & If(body, ""), Text.Encoding.UTF8)
    End Sub

    ''' <summary>Takes the package back from its recipients (the sender or one who may send as him).</summary>
    Public Function MsgRecall(pkgID As String, s As String) As Boolean
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing OrElse pkg("IsDraft") = "1" OrElse Not siGlobs.objUser.MayXUser(pkg("Sender"), siGlobs.objUser.InstID, "sendas", 10) Then Return Refuse(pkgID)
      Wrap.Execute("DELETE FROM mailboxitems WHERE PkgID=@p0 AND Username<>@p1", CInt(pkgID), pkg("Sender"))
      Wrap.Execute("DELETE FROM guestfileaccess WHERE PkgID=@p0", CInt(pkgID))
      Wrap.Execute("UPDATE packages SET Recalled=1 WHERE ID=@p0", CInt(pkgID))
      Return True
    End Function

#End Region

#Region "Reading"

    Private Function RecipientsXml(pkgID As String) As String
      Return SILUtility.MakeTag("Recipients", RowsXml(Wrap.Query("SELECT Name, Email, Field, Viewed FROM recipients WHERE PkgID=@p0 ORDER BY ID", CInt(pkgID)), "Recipient"))
    End Function

    ''' <summary>The package as &lt;Message&gt; for the owner (the caller when empty); markRead marks the owner's copy read.</summary>
    Public Function MsgGetMessage(pkgID As String, markRead As Boolean, mailbox As String, owner As String, b5 As Boolean, b6 As Boolean, b7 As Boolean, b8 As Boolean, b9 As Boolean) As String
      If String.IsNullOrEmpty(owner) Then owner = Caller
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing OrElse Not CanAccess(pkgID, owner) Then
        Refuse(pkgID)
        Return ""
      End If
      If markRead Then
        Wrap.Execute("UPDATE mailboxitems SET IsNew=0 WHERE PkgID=@p0 AND Username=@p1", CInt(pkgID), owner)
        Wrap.Execute("UPDATE recipients SET Viewed=1 WHERE PkgID=@p0 AND Username=@p1", CInt(pkgID), owner)
      End If
      Return SILUtility.MakeTag("Message", PackageFields(pkg, True, True), SILUtility.MakeTag("Recalled", pkg("Recalled")), RecipientsXml(pkgID),
                                AttachmentXML(Wrap.Query("SELECT * FROM attachments WHERE PkgID=@p0 ORDER BY ID", CInt(pkgID))))
    End Function

    Public Function MsgCurrentUserCanAccessMessage(pkgID As String, b As Boolean, owner As String, b2 As Boolean) As Boolean
      Return CanAccess(pkgID, Caller)
    End Function

    ''' <summary>Who received the package and who has read it, for its sender.</summary>
    Public Function MsgGetSendReceiptXML(pkgID As String, s2 As String, s3 As String, b As Boolean) As String
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing OrElse Not siGlobs.objUser.MayXUser(pkg("Sender"), siGlobs.objUser.InstID, "viewmsgs", 10) Then
        Refuse(pkgID)
        Return ""
      End If
      Return SILUtility.MakeTag("Receipt", SILUtility.MakeTag("PkgID", pkg("ID")), SILUtility.MakeTag("Subject", SILUtility.XHTMLClean(pkg("Subject"))), SILUtility.MakeTag("Created", pkg("Created")), RecipientsXml(pkgID))
    End Function

    ''' <summary>A draft or template of the caller's (in his Drafts or Templates, or sent by him) to edit, as &lt;Draft&gt;.</summary>
    Public Function MsgGetDraftTemplate(pkgID As String) As String
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing OrElse Not CanAccess(pkgID, Caller) Then
        Refuse(pkgID)
        Return ""
      End If
      Return SILUtility.MakeTag("Draft", PackageFields(pkg, True, True), SILUtility.MakeTag("Cc", SILUtility.XHTMLClean(pkg("Cc"))), SILUtility.MakeTag("Bcc", SILUtility.XHTMLClean(pkg("Bcc"))),
                                SILUtility.MakeTag("Expiration", pkg("Expiration")), SILUtility.MakeTag("DownloadLimit", pkg("DownloadLimit")), RecipientsXml(pkgID),
                                AttachmentXML(Wrap.Query("SELECT * FROM attachments WHERE PkgID=@p0 ORDER BY ID", CInt(pkgID))))
    End Function

    ''' <summary>The attachments of a package the caller may read, to pick from for a new one.</summary>
    Public Function MsgAddAttachmentFromExisting(pkgID As String) As String
      If Not CanAccess(pkgID, Caller) Then
        Refuse(pkgID)
        Return ""
      End If
      Return AttachmentXML(Wrap.Query("SELECT * FROM attachments WHERE PkgID=@p0 ORDER BY ID", CInt(pkgID)))
    End Function

#End Region

#Region "Mailboxes"

    Private Const ItemColumns As String = "p.ID, p.Subject, p.Sender, p.SenderName, p.SenderEmail, p.Created, m.IsNew, m.FolderID, (SELECT COUNT(*) FROM attachments a WHERE a.PkgID=p.ID) AS Attachments"

    ''' <summary>The owner's packages in the mailbox, newest first.</summary>
    Public Function MsgList(folderID As Integer, s2 As String, s3 As String, owner As String, b5 As Boolean, b6 As Boolean) As String
      Return RowsXml(Wrap.Query("SELECT " & ItemColumns & " FROM mailboxitems m JOIN packages p ON p.ID=m.PkgID WHERE m.FolderID=@p0 AND m.Username=@p1 ORDER BY p.Created DESC, p.ID DESC", folderID, owner), "Message")
    End Function

    ''' <summary>The packages sent to the caller that he has not read yet (those MsgCountNew counts).</summary>
    Public Function MsgListNew(b As Boolean, n As Integer) As String
      Return RowsXml(Wrap.Query("SELECT DISTINCT p.ID, p.Subject, p.Sender, p.SenderName, p.SenderEmail, p.Created, (SELECT COUNT(*) FROM attachments a WHERE a.PkgID=p.ID) AS Attachments " &
                                "FROM recipients r JOIN packages p ON p.ID=r.PkgID WHERE r.Username=@p0 AND r.Viewed=0 AND p.Recalled=0 ORDER BY p.Created DESC, p.ID DESC", Caller), "Message")
    End Function

    ''' <summary>Deletes the owner's copy of the package (from the one mailbox when its ID is given).</summary>
    Public Function MsgDelete(pkgID As String, mailboxID As String, owner As String, b As Boolean) As Boolean
      If Not IsNumeric(pkgID) Then Return Refuse(pkgID)
      Dim args As New List(Of Object) From {CInt(pkgID), owner}
      Dim inBox As String = If(IsNumeric(mailboxID), " AND FolderID" & InSql({mailboxID}, args), "")
      If Wrap.Execute("DELETE FROM mailboxitems WHERE PkgID=@p0 AND Username=@p1" & inBox, args.ToArray()) = 0 Then Return Refuse(pkgID)
      Return True
    End Function

    ''' <summary>Moves the owner's listed packages (IDs, comma between) from the mailbox to the target mailbox (the Inbox when none is given).</summary>
    Public Function MsgMove(pkgIDs As String, mailboxID As String, targetID As String, owner As String, b As Boolean) As Boolean
      If targetID = "" Then targetID = CStr(Box(owner, "Inbox").ID)
      Dim args As New List(Of Object) From {CInt(Val(targetID)), owner, CInt(Val(mailboxID))}
      If Wrap.Execute("UPDATE mailboxitems SET FolderID=@p0 WHERE Username=@p1 AND FolderID=@p2 AND PkgID" & InSql(Split(pkgIDs, ","), args), args.ToArray()) = 0 Then Return Refuse(pkgIDs)
      Return True
    End Function

    Private Function ListedItems(pkgIDs As IEnumerable(Of String), folderIDs As IEnumerable(Of String), args As List(Of Object)) As String
      Dim where As String = " WHERE Username=@p" & args.Count
      args.Add(Caller)
      where &= " AND PkgID" & InSql(pkgIDs, args)
      If folderIDs.Any() Then where &= " AND FolderID" & InSql(folderIDs, args)
      Return where
    End Function

    ''' <summary>Deletes the caller's copies of the listed packages (in the listed mailboxes, when any are listed).</summary>
    Public Function MsgINLISTDelete(pkgIDs As IEnumerable(Of String), folderIDs As IEnumerable(Of String)) As Boolean
      Dim args As New List(Of Object)
      Return Wrap.Execute("DELETE FROM mailboxitems" & ListedItems(pkgIDs, folderIDs, args), args.ToArray()) > 0 OrElse Refuse(String.Join(",", pkgIDs))
    End Function

    ''' <summary>Moves the caller's copies of the listed packages (from the listed mailboxes, when any are listed) to his Trash.</summary>
    Public Function MsgINLISTTrash(pkgIDs As IEnumerable(Of String), folderIDs As IEnumerable(Of String)) As Boolean
      Dim args As New List(Of Object) From {Box(Caller, "Trash").ID}
      Return Wrap.Execute("UPDATE mailboxitems SET FolderID=@p0" & ListedItems(pkgIDs, folderIDs, args), args.ToArray()) > 0 OrElse Refuse(String.Join(",", pkgIDs))
    End Function

#End Region

#Region "Address lookups"

    ''' <summary>
    ''' The users (and groups, type "group" or "") of the list document (MsgUserListXML), else of the
    ''' organisation, that the name fits: exactly by login name, user name, name or address, else as
    ''' the start of one of them. matches gets their number.
    ''' </summary>
    Public Function MsgUserLookup(name As String, entryType As String, owner As String, ByRef matches As Integer, doc As XmlDocument) As String
      If doc Is Nothing Then
        doc = New XmlDocument()
        doc.LoadXml(Parent.userEngine.MsgUserListXML(owner, True, ""))
      End If
      Dim candidates As New List(Of XmlNode)
      For Each node As XmlNode In doc.SelectNodes("/Users/User")
        If String.IsNullOrEmpty(entryType) OrElse String.Equals(node.SelectSingleNode("Type").InnerText, entryType, StringComparison.OrdinalIgnoreCase) Then candidates.Add(node)
      Next
      Dim fields As String() = {"Name", "Username", "RealName", "Email"}
      Dim found As List(Of XmlNode) = candidates.Where(Function(n) fields.Any(Function(f) String.Equals(n.SelectSingleNode(f).InnerText, name, StringComparison.OrdinalIgnoreCase))).ToList()
      If found.Count = 0 AndAlso Not String.IsNullOrEmpty(name) Then
        found = candidates.Where(Function(n) fields.Any(Function(f) n.SelectSingleNode(f).InnerText.StartsWith(name, StringComparison.OrdinalIgnoreCase))).ToList()
      End If
      matches = found.Count
      Return String.Concat(found.Select(Function(n) n.OuterXml))
    End Function

    ''' <summary>The users the caller may send as (himself first).</summary>
    Public Function MsgGetSendAsUserXML(s As String, b As Boolean) As String
      Dim rows As DataTable = Wrap.Query("SELECT Username, LoginName, RealName, Email FROM users WHERE InstID=@p0 AND Deleted=0 ORDER BY Username<>@p1, LoginName", siGlobs.objUser.InstID, Caller)
      For Each row As DataRow In rows.Select()
        If Not siGlobs.objUser.MayXUser(CStr(row("Username")), siGlobs.objUser.InstID, "sendas", 10) Then rows.Rows.Remove(row)
      Next
      Return RowsXml(rows, "User")
    End Function

#End Region

  End Class

End Namespace
