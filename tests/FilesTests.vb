Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core.Cryptography
Imports Xunit

Public Class FilesTests

  ''' <summary>A new user, signed on in the returned session; username gets its user name.</summary>
  Friend Shared Function SignedOn(ByRef username As String) As Web
    ' SignonTests.MakeUser gets the password that the sign-on below uses. The "1-" prefix on the
    ' login name gives the stored user name, the same form that MachineEngineTests.MakeUser builds
    ' for organisation 1.
    Dim name As String = SignonTests.MakeUser("pw")
    username = "1-" & name
    Dim web As New Web()
    ' Every later request through the returned Web runs in this signed-on session, so callers use
    ' it to act as this user over HTTP.
    web.Post("/human.aspx", "Transaction", "signon", "LoginName", name, "Password", "pw")
    Return web
  End Function

  ''' <summary>A folder of the owner; the reader (if any) gets the read right on it.</summary>
  Private Shared Function MakeFolder(owner As String, Optional reader As String = "") As String
    ' The folder's name and path come from the owner's user name under /Home/. LAST_INSERT_ID in
    ' the same batch returns the new folder's ID as the scalar result.
    Dim id As String = CStr(Web.Sql("INSERT INTO folders (InstID, Name, FolderPath, Owner) VALUES (1, @p0, CONCAT('/Home/', @p0), @p0); SELECT LAST_INSERT_ID()", owner))
    ' 1 << 20 sets bit 20, which MachineEngineTests reads as the read right. An empty reader skips
    ' this row, and then only the owner is named on the folder.
    If reader <> "" Then Web.Sql("INSERT INTO folderperms (FolderID, Username, Permission) VALUES (@p0, @p1, 1 << 20)", id, reader)
    Return id
  End Function

  ''' <summary>
  ''' The bytes stored into the folder by its owner through the engine members that machine2.aspx's
  ''' fileupload calls behind its licence check; answers the new file ID.
  ''' </summary>
  Private Shared Function StoreFile(owner As String, folderID As String, fileName As String, content As Byte()) As String
    ' The upload runs as the owner inside the test process rather than through machine2.aspx. Over
    ' HTTP, that page answers the licence refusal that the Machine2 test checks.
    Dim g As SILGlobals = MachineEngineTests.SignedOn(owner)
    Dim upload As FileUploadDownloadEngine = g.objEngine.fileUploadDownloadEngine
    Dim newFileID As Integer
    Dim dfp As DataFilePath = Nothing
    ' 40 is the success answer of both upload calls. FileStartOfUpload fills newFileID and dfp,
    ' the path that the content is written through next.
    Assert.Equal(40, upload.FileStartOfUpload(folderID, "", "", 1, 0, fileName, content.Length, "", "127.0.0.1", newFileID, "", dfp, Nothing))
    ' The content is written through Encryption.OpenFileForEncryption on that path, so the file on
    ' disk does not hold the plain bytes, as the first test checks.
    Using target As Stream = Encryption.OpenFileForEncryption(dfp, g.FileSystemFactory.Create())
      target.Write(content, 0, content.Length)
    End Using
    ' Ending the upload with the same ID, folder and length completes the row; the first test's
    ' query needs UploadComplete=1 and FileSize equal to the content's length.
    Assert.Equal(40, upload.FileEndUploadGood(newFileID, folderID, content.Length, "", fileName, "", "", False, 0, "", "", "", "", False, False))
    Return CStr(newFileID)
  End Function

  ''' <summary>machine2.aspx's fileupload of the bytes into the folder; answers the reply.</summary>
  Private Shared Function Upload(web As Web, folderID As String, fileName As String, content As Byte()) As String
    ' The form is built the way machine2.aspx reads it: Transaction names the action, Arg01 the
    ' folder, and the file part carries the bytes and their name. .Result blocks until the reply
    ' arrives.
    Using form As New MultipartFormDataContent()
      form.Add(New StringContent("fileupload"), "Transaction")
      form.Add(New StringContent(folderID), "Arg01")
      form.Add(New ByteArrayContent(content), "file", fileName)
      Return Web.Text(web.Client.PostAsync(Web.BaseUrl & "/machine2.aspx", form).Result)
    End Using
  End Function

  Private Shared Function Picture() As Byte()
    ' The picture is 300 by 200 pixels, so the thumbnail test can expect the 3:2 ratio kept at 120
    ' by 80.
    Using bmp As New Bitmap(300, 200), png As New MemoryStream()
      Using g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.SteelBlue)
        g.FillEllipse(Brushes.Orange, 20, 20, 200, 150)
      End Using
      bmp.Save(png, Imaging.ImageFormat.Png)
      Return png.ToArray()
    End Using
  End Function

  Private Shared Function Bytes(response As HttpResponseMessage) As Byte()
    Return response.Content.ReadAsByteArrayAsync().Result
  End Function

  <Fact>
  Public Sub AnUploadedFileAppearsInItsFolderAndIsStoredEncrypted()
    ' The owner gets the folder; the other user is given no right on it and is the writer who must
    ' be refused.
    Dim owner As String = Nothing, other As String = Nothing
    SignedOn(owner)
    SignedOn(other)
    Dim folder As String = MakeFolder(owner)
    ' The GUID makes the text unique to this run, so the search of the stored bytes cannot match
    ' an earlier run's file.
    Dim content As Byte() = System.Text.Encoding.ASCII.GetBytes("plain report text " & Guid.NewGuid().ToString())
    Dim id As String = StoreFile(owner, folder, "report.txt", content)
    Assert.Equal("report.txt", CStr(Web.Sql("SELECT OriginalFilename FROM files WHERE ID=@p0 AND FolderID=@p1 AND UploadComplete=1 AND FileSize=@p2", id, folder, content.Length)))
    ' The stored file sits under App_Data/data/files, then organisation 1, the folder ID and the
    ' file ID; the plain prefix must not appear in its bytes.
    Dim stored As Byte() = File.ReadAllBytes(Path.Combine(Web.Root, "src", "App_Data", "data", "files", "1", folder, id))
    Assert.DoesNotContain("plain report text", System.Text.Encoding.ASCII.GetString(stored))
    ' A user without the write right is refused before anything is stored.
    Dim g As SILGlobals = MachineEngineTests.SignedOn(other)
    ' A new-file ID of 0 and no path are passed because the start must fail before it uses them;
    ' 2020 is the same refusal code a reader gets on a rename in MachineEngineTests.
    Assert.NotEqual(40, g.objEngine.fileUploadDownloadEngine.FileStartOfUpload(folder, "", "", 1, 0, "intruder.txt", 1, "", "127.0.0.1", 0, "", Nothing, Nothing))
    Assert.Equal(2020, g.objEngine.ErrorCode)
    ' A count of 1 means only the owner's file is in the folder, so the refused start left no row.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM files WHERE FolderID=@p0", folder)))
  End Sub

  <Fact>
  Public Sub Machine2AnswersTheLicenceRefusalAndStoresNothing()
    Dim owner As String = Nothing
    Dim web As Web = SignedOn(owner)
    Dim folder As String = MakeFolder(owner)
    ' Even a signed-on session is answered with 3400 and the licence text.
    Dim reply As String = Upload(web, folder, "report.txt", {1, 2, 3})
    Assert.Contains("<ErrorCode>3400</ErrorCode>", reply)
    Assert.Contains("This client is not licensed", reply)
    ' Without a signed-on session it answers 2050 before the licence check.
    Assert.Contains("<ErrorCode>2050</ErrorCode>", Upload(New Web(), folder, "anon.txt", {1}))
    ' Neither of the two uploads added a row to the folder.
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM files WHERE FolderID=@p0", folder)))
  End Sub

  <Fact>
  Public Sub DownloadFileSendsTheBytesWithItsContentTypeAndName()
    Dim owner As String = Nothing, reader As String = Nothing
    SignedOn(owner)
    Dim readerWeb As Web = SignedOn(reader)
    ' Zero, high bytes and CR LF are mixed in, so any text decoding or line-ending change would
    ' alter the nine bytes compared below.
    Dim content As Byte() = {0, 1, 2, 200, 255, 13, 10, 128, 65}
    Dim id As String = StoreFile(owner, MakeFolder(owner, reader), "data.bin", content)

    ' The reader downloads through the folderperms read row that MakeFolder made for him.
    Dim response As HttpResponseMessage = readerWeb.Get("/DownloadFile.aspx?Arg01=" & id)
    Assert.Equal(content, Bytes(response))
    Assert.Equal("application/ValvoVex", response.Content.Headers.ContentType.MediaType)
    Assert.Equal("data.bin", response.Content.Headers.ContentDisposition.FileName.Trim(""""c))
    ' The download is logged once as File.Download with the reader's name and an XferSize of 9,
    ' the content's length.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='File.Download' AND FileID=@p0 AND Username=@p1 AND XferSize=9", id, reader)))

    ' Arg02=noattach drops the Content-Disposition header. Arg03 is appended to the media type
    ' after a hyphen, as the next two asserts show.
    response = readerWeb.Get("/DownloadFile.aspx?Arg01=" & id & "&Arg02=noattach&Arg03=x")
    Assert.Equal(content, Bytes(response))
    Assert.Equal("application/ValvoVex-x", response.Content.Headers.ContentType.MediaType)
    Assert.Null(response.Content.Headers.ContentDisposition)

    ' A read right given to a group is its members' right.
    Dim member As String = Nothing
    Dim memberWeb As Web = SignedOn(member)
    Dim folder As String = CStr(Web.Sql("SELECT FolderID FROM files WHERE ID=@p0", id))
    ' Before any group grant the member is refused. The batch below then creates a group holding
    ' the member and grants that group bit 20 on the file's folder.
    Assert.Contains("You do not have permission", Web.Text(memberWeb.Get("/DownloadFile.aspx?Arg01=" & id)))
    Web.Sql("INSERT INTO usergroups (InstID, Name) VALUES (1, 'readers'); INSERT INTO groupmembers (GroupID, Username) VALUES (LAST_INSERT_ID(), @p0); " &
            "INSERT INTO folderperms (FolderID, GroupID, Permission) VALUES (@p1, LAST_INSERT_ID(), 1 << 20)", member, folder)
    Assert.Equal(content, Bytes(memberWeb.Get("/DownloadFile.aspx?Arg01=" & id)))
  End Sub

  <Fact>
  Public Sub ViewFileShowsAnImageInlineWithItsExactLengthAndItsThumbnail()
    Dim owner As String = Nothing
    Dim web As Web = SignedOn(owner)
    Dim png As Byte() = Picture()
    Dim id As String = StoreFile(owner, MakeFolder(owner), "photo.png", png)

    ' Arg02=2 asks for the full file, which is served inline as image/png, byte for byte.
    Dim response As HttpResponseMessage = web.Get("/ViewFile.aspx?Arg01=" & id & "&Arg02=2")
    Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType)
    Assert.Equal("inline", response.Content.Headers.ContentDisposition.DispositionType)
    Assert.Equal(png, Bytes(response))

    ' Arg02=1 asks for the thumbnail, which is a JPEG: the 300 by 200 picture is scaled to 120 by
    ' 80.
    response = web.Get("/ViewFile.aspx?Arg01=" & id & "&Arg02=1")
    Assert.Equal("image/jpeg", response.Content.Headers.ContentType.MediaType)
    Using thumb As Image = Image.FromStream(New MemoryStream(Bytes(response)))
      Assert.Equal(120, thumb.Width)
      Assert.Equal(80, thumb.Height)
    End Using
  End Sub

  <Fact>
  Public Sub ViewFileRefusesAFileThatIsNoImageOrHasNoThumbnail()
    Dim owner As String = Nothing
    Dim web As Web = SignedOn(owner)
    Dim folder As String = MakeFolder(owner)
    Dim textID As String = StoreFile(owner, folder, "notes.txt", {65, 66})
    ' A .txt file is refused for viewing because of its type.
    Assert.Contains("This type of file cannot be viewed.", Web.Text(web.Get("/ViewFile.aspx?Arg01=" & textID & "&Arg02=2")))
    ' Not an image inside: no thumbnail is made, so only the full view works.
    Dim broken As String = StoreFile(owner, folder, "broken.png", {1, 2, 3})
    Assert.Contains("No thumbnail is available for this file.", Web.Text(web.Get("/ViewFile.aspx?Arg01=" & broken & "&Arg02=1")))
    ' Although the bytes are no image, the full view still serves the three stored bytes of the
    ' .png file.
    Assert.Equal(New Byte() {1, 2, 3}, Bytes(web.Get("/ViewFile.aspx?Arg01=" & broken & "&Arg02=2")))
  End Sub

  <Fact>
  Public Sub AUserWithoutRightsToTheFolderIsRefusedOnEachPage()
    Dim owner As String = Nothing, other As String = Nothing
    SignedOn(owner)
    Dim otherWeb As Web = SignedOn(other)
    ' A real picture is stored, so any refusal below comes from the folder rights and not from the
    ' file's type.
    Dim id As String = StoreFile(owner, MakeFolder(owner), "secret.png", Picture())

    Dim download As HttpResponseMessage = otherWeb.Get("/DownloadFile.aspx?Arg01=" & id)
    ' A refusal comes back as an HTML page of type text/html instead of the file's bytes.
    Assert.Equal("text/html", download.Content.Headers.ContentType.MediaType)
    Assert.Contains("You do not have permission to download this file.", Web.Text(download))
    Dim view As HttpResponseMessage = otherWeb.Get("/ViewFile.aspx?Arg01=" & id & "&Arg02=2")
    Assert.Equal("text/html", view.Content.Headers.ContentType.MediaType)
    Assert.Contains("You do not have permission to download this file.", Web.Text(view))

    ' Without a signed-on session neither serves anything.
    Assert.Contains("You are not signed on.", Web.Text(New Web().Get("/DownloadFile.aspx?Arg01=" & id)))
    Assert.Contains("You are not signed on.", Web.Text(New Web().Get("/ViewFile.aspx?Arg01=" & id & "&Arg02=2")))
  End Sub

  <Fact>
  Public Sub ThinPollReportsTheNewPackagesAndFilesOfTheSession()
    Dim owner As String = Nothing, reader As String = Nothing
    Dim ownerWeb As Web = SignedOn(owner)
    Dim readerWeb As Web = SignedOn(reader)
    Dim id As String = StoreFile(owner, MakeFolder(owner, reader), "new.txt", {1, 2})
    ' The reader has the read right on the folder through MakeFolder, and this package names him
    ' as its recipient, so his poll counts one new message and one new file.
    Web.Sql("INSERT INTO packages (InstID, Sender, Subject) VALUES (1, @p0, 'hi'); INSERT INTO recipients (PkgID, Username) VALUES (LAST_INSERT_ID(), @p1)", owner, reader)

    Dim body As String = Web.Text(readerWeb.Get("/ThinPoll.aspx"))
    Assert.Contains("<span id=""NewMsgsCount"">1</span>", body)
    Assert.Contains("<span id=""NewFilesCount"">1</span>", body)
    ' The uploader's own file is not new to it, and a downloaded file is no longer new.
    Assert.Contains("<span id=""NewFilesCount"">0</span>", Web.Text(ownerWeb.Get("/ThinPoll.aspx")))
    ' The download's response is ignored; only its effect on the new-files count matters.
    readerWeb.Get("/DownloadFile.aspx?Arg01=" & id)
    Assert.Contains("<span id=""NewFilesCount"">0</span>", Web.Text(readerWeb.Get("/ThinPoll.aspx")))
    ' Without a session the poll answers an empty body.
    Assert.Equal("", Web.Text(New Web().Get("/ThinPoll.aspx")))
  End Sub

  <Fact>
  Public Sub ViewFileMakesAClientCertificateRegisteredToTheUser()
    Dim owner As String = Nothing
    Dim web As Web = SignedOn(owner)
    ' The certificate transaction takes the name parts in arg02 and arg05, the country in arg14
    ' and the PFX password in Arg09. The answer is a PFX file named after the first name.
    Dim response As HttpResponseMessage = web.Post("/ViewFile.aspx", "Transaction", "usercreateclientcertreally", "arg02", "Ann", "arg05", "Smith", "arg14", "US", "Arg09", "secret")
    Assert.Equal("Ann.PFX", response.Content.Headers.ContentDisposition.FileName.Trim(""""c))
    ' The file opens with the same password, and the certificate must carry its private key and a
    ' subject that joins both names.
    Dim cert As New X509Certificate2(Bytes(response), "secret")
    Assert.True(cert.HasPrivateKey)
    Assert.Contains("CN=Ann Smith", cert.Subject)
    ' The certificate's hash is registered in certinfo under the signed-on owner's user name.
    Assert.Equal(owner, CStr(Web.Sql("SELECT Username FROM certinfo WHERE CertType='1' AND DataType='1' AND CertData=@p0", cert.GetCertHashString())))
  End Sub

End Class
