Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Core.Cryptography
Imports Xunit

Public Class WebPostTests

  ''' <summary>A web-post folder (type 19) of the organisation; answers its ID.</summary>
  Friend Shared Function MakeFolder(instID As Integer, Optional responseType As Integer = 1, Optional responsePath As String = "", Optional responseText As String = "") As Integer
    ' The name is "wp" plus ten hex digits of a GUID, so the lookup by Name below finds only this
    ' folder.
    Dim name As String = "wp" & Guid.NewGuid().ToString("N").Substring(0, 10)
    Web.Sql("INSERT INTO folders (InstID, Name, FolderType, FolderPath, ResponseType, ResponsePath, ResponseText) VALUES (@p0, @p1, 19, CONCAT('/WebPosts/', @p1), @p2, @p3, @p4)",
            instID, name, responseType, responsePath, responseText)
    Return CInt(Web.Sql("SELECT ID FROM folders WHERE Name=@p0", name))
  End Function

  ''' <summary>A new organisation of its own, so that its host permits touch no other test.</summary>
  Private Shared Function MakeInst() As Integer
    Dim name As String = "wpo" & Guid.NewGuid().ToString("N").Substring(0, 10)
    ' Only the name is set; every other column takes its default.
    Web.Sql("INSERT INTO institutions (Name) VALUES (@p0)", name)
    Return CInt(Web.Sql("SELECT ID FROM institutions WHERE Name=@p0", name))
  End Function

  ''' <summary>The plain content of a stored file, read from the program's encrypted file store.</summary>
  Friend Shared Function StoredText(fileID As Object) As String
    Environment.SetEnvironmentVariable("DMZ_WebRoot", Path.Combine(Web.Root, "src"))
    Dim instID As Integer = CInt(Web.Sql("SELECT InstID FROM files WHERE ID=@p0", fileID))
    Dim folderID As Integer = CInt(Web.Sql("SELECT FolderID FROM files WHERE ID=@p0", fileID))
    Dim store As New LocalFileSystem(Path.Combine(Web.Root, "src", "App_Data", "data", "files"))
    ' The stored file is found by its organisation, folder and file ID under App_Data/data/files
    ' and decrypted as it is read. ISO-8859-1 maps each byte to one character.
    Using stored As Stream = Encryption.OpenFileForDecryption(New DataFilePath(instID, folderID, CStr(fileID)), store), reader As New StreamReader(stored, Text.Encoding.GetEncoding("iso-8859-1"))
      Return reader.ReadToEnd()
    End Using
  End Function

  <Fact>
  Public Sub AFormPostIsSavedInItsFolderWithTheReplyPageAndANoticeAndDownloads()
    ' [name] is filled from the Name field and [trackingid] from the new file's ID, as the
    ' assertions below show.
    Dim folder As Integer = MakeFolder(1, responseText:="Thanks [name], your number is [trackingid].")
    ' The silock: fields steer the post. FolderID picks the folder and is not stored, while the
    ' email both receives the notice and is stored as an <email> element.
    Dim body As String = Web.Text(New Web().Post("/webpost.aspx", "silock:FolderID", CStr(folder), "Name", "Ann & Bo", "msg", "Hi", "silock:email", "ann@example.com"))
    Dim fileID As Object = Web.Sql("SELECT ID FROM files WHERE FolderID=@p0", folder)
    ' The reply page HTML-escapes the field value, so "&" shows as &amp;.
    Assert.Contains("Thanks Ann &amp; Bo, your number is " & CStr(fileID) & ".", body)
    Assert.Equal("<name>Ann &amp; Bo</name><msg>Hi</msg><email>ann@example.com</email>", StoredText(fileID))
    ' The notice body is the same text unescaped, sent to the posted email.
    Assert.Equal("Thanks Ann & Bo, your number is " & CStr(fileID) & ".", CStr(Web.Sql("SELECT Body FROM notices WHERE FileID=@p0 AND Recipient='ann@example.com'", fileID)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='File.Upload' AND FileID=@p0 AND Error=0", CStr(fileID))))
    ' A reader of the folder downloads the saved post under a name made from its ID.
    Dim reader As String = Nothing
    Dim readerWeb As Web = FilesTests.SignedOn(reader)
    ' The reader signed on above gets the folder permission value 1 << 20, and with it the
    ' download below succeeds.
    Web.Sql("INSERT INTO folderperms (FolderID, Username, Permission) VALUES (@p0, @p1, 1 << 20)", folder, reader)
    Dim download As HttpResponseMessage = readerWeb.Get("/DownloadFile.aspx?Arg01=" & CStr(fileID))
    Assert.Equal("<name>Ann &amp; Bo</name><msg>Hi</msg><email>ann@example.com</email>", Web.Text(download))
    ' The download is named with the file ID followed by .xml.
    Assert.Contains(CStr(fileID) & ".xml", download.Content.Headers.ContentDisposition.ToString())
  End Sub

  <Fact>
  Public Sub TheReplyAndTheNoticeAreInThePostsLanguageWithPlainSpaces()
    Dim inst As Integer = MakeInst()
    Web.Sql("UPDATE institutions SET LangsOrgAllowed='en,fr' WHERE ID=@p0", inst)
    ' The reply text holds one lang::text entry per language, separated by ||. The posted language
    ' picks the fr entry, and [msg] is filled from the msg field.
    Dim folder As Integer = MakeFolder(inst, responseText:="en::Thanks [name]||fr::Merci [name] pour [msg]")
    Dim body As String = Web.Text(New Web().Post("/webpost.aspx", "valvovex_OrgID", CStr(inst), "valvovex_FolderID", CStr(folder), "valvovex_Language", "fr", "valvovex_email", "ann@example.com", "Name", "Ann", "msg", "Hi"))
    Assert.Contains("Merci Ann pour Hi", body)
    Assert.Equal("Merci Ann pour Hi", CStr(Web.Sql("SELECT Body FROM notices WHERE Recipient='ann@example.com' AND FileID=(SELECT ID FROM files WHERE FolderID=@p0)", folder)))
  End Sub

  <Fact>
  Public Sub TheSamePostRepeatedInASessionIsRefused()
    Dim folder As Integer = MakeFolder(1)
    Dim web As New Web()
    web.Post("/webpost.aspx", "silock:folderid", CStr(folder), "a", "1")
    ' The same fields posted again in the same session are refused.
    Assert.Contains("Double Post Rejected", Web.Text(web.Post("/webpost.aspx", "silock:folderid", CStr(folder), "a", "1")))
    ' Other content is a new post.
    web.Post("/webpost.aspx", "silock:folderid", CStr(folder), "a", "2")
    ' The first and third posts are stored and the repeat is not, which gives two files.
    Assert.Equal(2L, CLng(Web.Sql("SELECT COUNT(*) FROM files WHERE FolderID=@p0", folder)))
  End Sub

  <Fact>
  Public Sub AFolderWithResponseType0RedirectsAndValvovexFieldsAreControlFields()
    ' ResponseType 0 answers with a redirect to ResponsePath instead of a reply page. The client
    ' follows no redirects, so the 302 itself is seen.
    Dim folder As Integer = MakeFolder(1, 0, "http://127.0.0.1/thanks.html")
    Dim response As HttpResponseMessage = New Web().Post("/webpost.aspx", "valvovex_folderid", CStr(folder), "valvovex_email", "x@example.com", "q", "1")
    Assert.Equal(HttpStatusCode.Found, response.StatusCode)
    Assert.Equal("http://127.0.0.1/thanks.html", response.Headers.Location.ToString())
    ' The valvovex_ prefix and field names in any case work like silock:. The folder field is left
    ' out of the stored XML, and the other fields keep their posted order.
    Assert.Equal("<email>x@example.com</email><q>1</q>", StoredText(Web.Sql("SELECT ID FROM files WHERE FolderID=@p0", folder)))
  End Sub

  <Fact>
  Public Sub APostNamingNoFolderAnUnknownOneOrAnotherOrganisationsGetsTheErrorPage()
    Assert.Contains("A user error occurred while accepting this file: Invalid Folder Name, cannot be blank.", Web.Text(New Web().Post("/webpost.aspx", "a", "1")))
    Assert.Contains("Invalid Folder ID: 999", Web.Text(New Web().Post("/webpost.aspx", "silock:folderid", "999", "a", "1")))
    Dim other As Integer = MakeFolder(MakeInst())
    ' Without an organisation field, another organisation's folder is refused like an unknown one.
    Assert.Contains("Invalid Folder ID: " & other, Web.Text(New Web().Post("/webpost.aspx", "silock:folderid", CStr(other), "a", "1")))
    ' An organisation ID of 0 is refused as invalid or blank.
    Assert.Contains("Invalid or blank Inst ID", Web.Text(New Web().Post("/webpost.aspx?abc", "silock:instid", "0", "a", "1")))
    Assert.Contains("Invalid Inst ID: '99999'", Web.Text(New Web().Post("/webpost.aspx", "valvovex_OrgID", "99999", "valvovex_FolderID", "1", "a", "1")))
  End Sub

  <Fact>
  Public Sub HostPermitsDenyAllowOrAllowNewFoldersByTheFirstMatchingRule()
    Dim inst As Integer = MakeInst()
    Dim folder As Integer = MakeFolder(inst)
    Dim name As String = "auto" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ' Each post uses a new client, and so a new session, plus a GUID value, so no post repeats
    ' another.
    Dim post = Function(field As String, value As String) Web.Text(New Web().Post("/webpost.aspx", "silock:instid", CStr(inst), field, value, "a", Guid.NewGuid().ToString()))
    ' No rule: allowed, but no folder is made.
    Assert.Contains("Tracking ID", post("silock:folderid", CStr(folder)))
    ' With no rule at all, posting to an existing folder works but making a folder by name does
    ' not.
    Assert.Contains("This host is not allowed to auto-create folder '" & name & "'.", post("silock:foldername", name))
    ' A rule for another host does not count; the first rule by priority that fits decides.
    Web.Sql("INSERT INTO hostpermits (InstID, PermitID, Priority, Host, Rule) VALUES (@p0, 1, 1, '10.9.9.9', 0), (@p0, 1, 2, '127.0.0.*', 0), (@p0, 1, 3, '127.0.0.1', 2)", inst)
    Assert.Contains("Not allowing webposts from host 127.0.0.1", post("silock:folderid", CStr(folder)))
    Web.Sql("UPDATE hostpermits SET Priority=9 WHERE InstID=@p0 AND Rule=0", inst)
    Assert.Contains("Tracking ID", post("silock:foldername", name))
    ' The folder was made as a type-19 folder of this organisation, and the post was saved in it.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM folders f JOIN files x ON x.FolderID=f.ID WHERE f.InstID=@p0 AND f.Name=@p1 AND f.FolderType=19", inst, name)))
  End Sub

End Class
