' STAND-IN for the product's back-end message engine (SILEngine.msgEngine), which is not part of
' this code: packages (secure messages), their recipients and attachments, and guests' access to
' them by access code, on the tables packages, recipients, attachments and guestfileaccess.
' Attachment contents are the files attachments/<ID> under the data folder.
Imports System.IO
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    Private m_msgEngine As MsgEngine

    Public ReadOnly Property msgEngine As MsgEngine
      Get
        If m_msgEngine Is Nothing Then m_msgEngine = New MsgEngine(Me, siGlobs)
        Return m_msgEngine
      End Get
    End Property

  End Class

  Partial Public Class MsgEngine

    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Public Shared ReadOnly Property AttachmentFolder As String
      Get
        Return Path.Combine(SystemSettings.FilesBaseDir, "attachments")
      End Get
    End Property

    ''' <summary>The validation code of a guest's access code and password: hex SHA-256 of both.</summary>
    Public Function MsgMakeGuestFileValidationCode(accessCode As String, password As String) As String
      Return SILCrypt.DMZHashOfString(accessCode & password)
    End Function

    ''' <summary>A new access code: 20 random letters and digits.</summary>
    Public Function MsgMakeAccessCode() As String
      Const chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"
      Dim sb As New Text.StringBuilder()
      For i As Integer = 1 To 20
        sb.Append(chars(siGlobs.objCrypt.MakeRandomInt(chars.Length)))
      Next
      Return sb.ToString()
    End Function

    Private Function PackageRow(pkgID As String) As SILDictionary(Of String, String)
      If Not IsNumeric(pkgID) Then Return Nothing
      Dim rows As DataTable = Wrap.Query("SELECT * FROM packages WHERE ID=@p0", CInt(pkgID))
      If rows.Rows.Count = 0 Then Return Nothing
      Return SILDBWrap.RowToDictionary(rows.Rows(0))
    End Function

    Private Function NoSuchPackage() As String
      Parent.SetError(4400, siGlobs.objI11N.GetMsg(29005))
      Return ""
    End Function

    ''' <summary>The package's sender, subject and date as &lt;MessageInfo&gt;; "" with an error when there is no such package.</summary>
    Public Function MsgGetMessageInfo(pkgID As String, unused1 As String, unused2 As String, withSender As Boolean, withBody As Boolean) As String
      Parent.ClearError()
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing Then Return NoSuchPackage()
      Return SILUtility.MakeTag("MessageInfo", PackageFields(pkg, withSender, withBody))
    End Function

    Private Function PackageFields(pkg As SILDictionary(Of String, String), withSender As Boolean, withBody As Boolean) As String
      Dim xml As String = SILUtility.MakeTag("PkgID", pkg("ID")) &
        SILUtility.MakeTag("Subject", SILUtility.XHTMLClean(pkg("Subject"))) &
        SILUtility.MakeTag("Created", pkg("Created")) &
        SILUtility.MakeTag("NoReplyAll", pkg("NoReplyAll"))
      If withSender Then xml &= SILUtility.MakeTag("SenderName", SILUtility.XHTMLClean(pkg("SenderName"))) & SILUtility.MakeTag("SenderEmail", SILUtility.XHTMLClean(pkg("SenderEmail")))
      If withBody Then xml &= SILUtility.MakeCDataTag("Body", pkg("Body"))
      Return xml
    End Function

    ''' <summary>
    ''' The package of a guest's access code as &lt;Message&gt; (sender, subject, body, recipients,
    ''' attachments); markViewed records that the guest opened it. "" with an error for an unknown code.
    ''' </summary>
    Public Function MsgGetMessageForGuest(accessCode As String, markViewed As Boolean) As String
      Parent.ClearError()
      Dim pkgID As Object = Wrap.Scalar("SELECT PkgID FROM guestfileaccess WHERE AccessCode=@p0", accessCode)
      Dim pkg As SILDictionary(Of String, String) = If(pkgID Is Nothing, Nothing, PackageRow(CStr(pkgID)))
      If pkg Is Nothing Then Return NoSuchPackage()
      If markViewed Then Wrap.Execute("UPDATE guestfileaccess SET Viewed=1 WHERE AccessCode=@p0", accessCode)
      Dim recips As New Text.StringBuilder()
      For Each row As DataRow In Wrap.Query("SELECT Name, Email FROM recipients WHERE PkgID=@p0 ORDER BY ID", CInt(pkg("ID"))).Rows
        recips.Append(SILUtility.MakeTag("Recipient", SILUtility.MakeTag("Name", SILUtility.XHTMLClean(CStr(row("Name")))), SILUtility.MakeTag("Email", SILUtility.XHTMLClean(CStr(row("Email"))))))
      Next
      Return SILUtility.MakeTag("Message", PackageFields(pkg, True, True), SILUtility.MakeTag("Recipients", recips.ToString()), AttachmentXML(Wrap.Query("SELECT * FROM attachments WHERE PkgID=@p0 ORDER BY ID", CInt(pkg("ID")))))
    End Function

    Private Function AttachmentXML(rows As DataTable) As String
      Dim xml As New Text.StringBuilder()
      For Each row As DataRow In rows.Rows
        xml.Append(SILUtility.MakeTag("Attachment", SILUtility.MakeTag("ID", row("ID")), SILUtility.MakeTag("Name", SILUtility.XHTMLClean(CStr(row("OriginalFilename")))), SILUtility.MakeTag("Size", row("FileSize"))))
      Next
      Return SILUtility.MakeTag("Attachments", xml.ToString())
    End Function

    Private Shared Function IDList(list As String) As List(Of Integer)
      Dim ids As New List(Of Integer)
      For Each part As String In If(list, "").Split(","c)
        If IsNumeric(part) Then ids.Add(CInt(part))
      Next
      Return ids
    End Function

    ''' <summary>The attachments named in the list (IDs, comma between) that belong to the temporary package, as &lt;Attachments&gt;.</summary>
    Public Function MsgMakeAttachmentListXML(list As String, unused As String, tempPkgID As String) As String
      Dim rows As DataTable = Wrap.Query("SELECT * FROM attachments WHERE PkgID=0 AND TempPkgID=@p0 ORDER BY ID", If(tempPkgID, ""))
      Dim wanted As List(Of Integer) = IDList(list)
      For Each row As DataRow In rows.Select()
        If Not wanted.Contains(CInt(row("ID"))) Then rows.Rows.Remove(row)
      Next
      Return AttachmentXML(rows)
    End Function

    ''' <summary>Drops an attachment not yet sent, and its ID from the list.</summary>
    Public Sub MsgRemoveAttachment(attachID As String, ByRef list As String)
      If Not IsNumeric(attachID) Then Return
      If Wrap.Execute("DELETE FROM attachments WHERE ID=@p0 AND PkgID=0", CInt(attachID)) > 0 Then
        File.Delete(Path.Combine(AttachmentFolder, CStr(CInt(attachID))))
      End If
      Dim rest As String = ""
      For Each id As Integer In IDList(list)
        If id <> CInt(attachID) Then rest = SILUtility.DelimitAppend(rest, CStr(id), ",")
      Next
      list = rest
    End Sub

    Public Sub MsgRemoveAllAttachments(list As String)
      For Each id As Integer In IDList(list)
        MsgRemoveAttachment(CStr(id), "")
      Next
    End Sub

    ''' <summary>
    ''' The name and content (a string of bytes, one character a byte) of an attachment of the
    ''' package the access code opens; False with an error for any other attachment.
    ''' </summary>
    Public Function MsgReadAttachmentForGuest(accessCode As String, attachID As String, ByRef name As String, ByRef contents As String) As Boolean
      Parent.ClearError()
      Dim rows As DataTable = Wrap.Query("SELECT a.ID, a.OriginalFilename FROM attachments a JOIN guestfileaccess g ON g.PkgID=a.PkgID WHERE a.PkgID<>0 AND g.AccessCode=@p0 AND a.ID=@p1", If(accessCode, ""), CInt(Val(attachID)))
      Dim file As String = Path.Combine(AttachmentFolder, CStr(CInt(Val(attachID))))
      If rows.Rows.Count = 0 OrElse Not IO.File.Exists(file) Then
        Parent.SetError(4404, siGlobs.objI11N.GetMsg(29012))
        Return False
      End If
      name = CStr(rows.Rows(0)("OriginalFilename"))
      contents = Text.Encoding.GetEncoding("iso-8859-1").GetString(IO.File.ReadAllBytes(file))
      Return True
    End Function

    ''' <summary>The package as an XML document (&lt;Message&gt; with sender, subject, body); Nothing for an unknown package.</summary>
    Public Function MsgGetDoc(pkgID As String, withRecipients As Boolean) As XmlDocument
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing Then Return Nothing
      Dim doc As New XmlDocument()
      doc.LoadXml(SILUtility.MakeTag("Message", PackageFields(pkg, True, True)))
      Return doc
    End Function

    ''' <summary>0 = reply to all, 1 = reply to the sender only, 2 = no reply.</summary>
    Public Function MsgGetNoReplyAllFromDoc(doc As XmlDocument) As Integer
      If doc Is Nothing Then Return 2
      Return CInt(Val(doc.SelectSingleNode("/Message/NoReplyAll").InnerText))
    End Function

    Public Function MsgGetBodyFromDoc(doc As XmlDocument) As String
      If doc Is Nothing Then Return ""
      Return doc.SelectSingleNode("/Message/Body").InnerText
    End Function

    ''' <summary>The package's subject, XHTML-cleaned.</summary>
    Public Function MsgGetSubject(pkgID As String) As String
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      Return If(pkg Is Nothing, "", SILUtility.XHTMLClean(pkg("Subject")))
    End Function

    ''' <summary>A reply's body: an empty line, the original's sender, date and subject, then its body.</summary>
    Public Function MsgMakeForwardReplyBody(pkgID As String, body As String) As String
      Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgID)
      If pkg Is Nothing Then Return body
      Return "<p></p><p>" & siGlobs.objI11N.GetMsg(29006, SILUtility.XHTMLClean(pkg("SenderName")), SILUtility.XHTMLClean(pkg("SenderEmail")), pkg("Created"), SILUtility.XHTMLClean(pkg("Subject"))) & "</p><p>" & body
    End Function

    ''' <summary>A package about to be sent with no subject gets the "no subject" text.</summary>
    Public Sub MsgGetSubjectAndBodyIfNec(ByRef subject As String, ByRef body As String, action As String)
      If (action = "send" OrElse action = "sendauto") AndAlso Trim(subject) = "" Then subject = siGlobs.objI11N.GetMsg(29007)
      If body Is Nothing Then body = ""
    End Sub

    ''' <summary>
    ''' Sends a guest's package: to the self-provisioned recipients, else to the sender of the
    ''' guest's package, with the attachments of the list. Returns the guest's access code to
    ''' the new package (opened with the guest's validation code), or "0" with an error.
    ''' </summary>
    Public Function MsgPostForGuest(pkgInfo As SILGuestPackageInfo, subject As String, message As CleanedMessage, attachList As String, fromEmail As String, unused As String) As String
      Parent.ClearError()
      If Not message.IsSafe Then
        Parent.SetError(4402, siGlobs.objI11N.GetMsg(29008))
        Return "0"
      End If
      Dim recips As New List(Of String())   ' username, name, email
      If pkgInfo.IsSelfProvisioned Then
        ' A guest sends a package of his own only where the organisation lets guests self-provision.
        If CInt(If(Wrap.Scalar("SELECT GuestAccessSelfProvisionType FROM institutions WHERE ID=@p0", CInt(pkgInfo.InstID)), 0)) = 0 Then
          Parent.SetError(4403, siGlobs.objI11N.GetMsg(29011))
          Return "0"
        End If
        For Each entry As String In pkgInfo.SelfProvisionedRecips.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
          Dim rows As DataTable = Wrap.Query("SELECT Username, RealName, Email FROM users WHERE InstID=@p0 AND (LoginName=@p1 OR Email=@p1 OR Username=@p1)", CInt(pkgInfo.InstID), entry.Trim())
          If rows.Rows.Count > 0 Then recips.Add(New String() {CStr(rows.Rows(0)(0)), CStr(rows.Rows(0)(1)), CStr(rows.Rows(0)(2))})
        Next
      Else
        Dim pkg As SILDictionary(Of String, String) = PackageRow(pkgInfo.PkgID)
        If pkg IsNot Nothing Then recips.Add(New String() {pkg("Sender"), pkg("SenderName"), pkg("SenderEmail")})
      End If
      If recips.Count = 0 Then
        Parent.SetError(4401, siGlobs.objI11N.GetMsg(29009))
        Return "0"
      End If
      ' The package goes out from the guest's own address, whatever address the form carried.
      If pkgInfo.EmailAddr <> "" Then fromEmail = pkgInfo.EmailAddr
      Dim newID As Long = Wrap.Insert("INSERT INTO packages (InstID, Sender, SenderName, SenderEmail, Subject, Body) VALUES (@p0, '', @p1, @p1, @p2, @p3)",
        CInt(pkgInfo.InstID), fromEmail, SILUtility.XHTMLUnClean(subject), message.Value)
      For Each r As String() In recips
        Wrap.Execute("INSERT INTO recipients (PkgID, Username, Name, Email) VALUES (@p0, @p1, @p2, @p3)", newID, r(0), r(1), r(2))
        If r(0) <> "" Then PlaceItem(newID, r(0), "Inbox", True)
      Next
      For Each id As Integer In IDList(attachList)
        Wrap.Execute("UPDATE attachments SET PkgID=@p0 WHERE ID=@p1 AND PkgID=0", newID, id)
      Next
      Dim code As String = MsgMakeAccessCode()
      Wrap.Execute("INSERT INTO guestfileaccess (AccessCode, ValidationCode, InstID, PkgID, EmailAddr, Viewed) VALUES (@p0, @p1, @p2, @p3, @p4, 1)",
        code, pkgInfo.ValidationCode, CInt(pkgInfo.InstID), newID, pkgInfo.EmailAddr)
      Return code
    End Function

  End Class

End Namespace
