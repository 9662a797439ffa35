Imports Xunit

Public Class GuestTests

  ''' <summary>A package from a user of the default organisation to a guest, as the engine stores it; answers the guest's access code.</summary>
  Friend Shared Function MakePackage(password As String, Optional noReplyAll As Integer = 0, Optional selfProvisionedTo As String = "") As String
    ' "gt" plus 12 hex characters of a GUID gives each call its own access code. The subject
    ' embeds the code so that assertions can find this package on the pages.
    Dim code As String = "gt" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Dim pkgID As Object = 0
    ' A self-provisioned code gets no package: pkgID stays 0, SelfProvisioned becomes 1, and
    ' selfProvisionedTo names the recipients.
    If selfProvisionedTo = "" Then
      Web.Sql("INSERT INTO packages (InstID, Sender, SenderName, SenderEmail, Subject, Body, NoReplyAll) VALUES (1, '1-sender', 'Sam Sender', 'sam@example.com', CONCAT('Subject ', @p0), 'Hello <b>guest</b>', @p1)", code, noReplyAll)
      ' MAX(ID) is taken as the ID of the package just inserted.
      pkgID = Web.Sql("SELECT MAX(ID) FROM packages")
      Web.Sql("INSERT INTO recipients (PkgID, Name, Email) VALUES (@p0, 'Gus', 'gus@guest.example')", pkgID)
    End If
    ' ValidationCode holds the lowercase hex SHA-256 of the access code followed by the password,
    ' rather than the password itself.
    Web.Sql("INSERT INTO guestfileaccess (AccessCode, ValidationCode, InstID, PkgID, EmailAddr, SelfProvisioned, SelfProvisionedRecips) VALUES (@p0, LOWER(SHA2(CONCAT(@p0, @p1), 256)), 1, @p2, 'gus@guest.example', @p3, @p4)",
            code, password, pkgID, If(selfProvisionedTo = "", 0, 1), selfProvisionedTo)
    Return code
  End Function

  Private Shared Function Open(web As Web, code As String, password As String) As String
    ' The msgpassword post carries the code in Arg06, an empty Arg07 and the password in Arg01,
    ' and answers the page's text.
    Return Web.Text(web.Post("/guestaccess.aspx", "Transaction", "msgpassword", "Arg06", code, "Arg07", "", "Arg01", password))
  End Function

  Private Shared Function Token(page As String) As String
    ' Gets the value of the hidden csrftoken field of a page, or an empty string if the page has
    ' no such field.
    Return Text.RegularExpressions.Regex.Match(page, "name=""csrftoken"" value=""([^""]*)""").Groups(1).Value
  End Function

  <Fact>
  Public Sub AccessCodeAsksForThePasswordAndTheRightOneShowsThePackage()
    Dim code As String = MakePackage("pw1")
    Dim web As New Web()
    ' With only the access code, the page asks for the password but already shows the subject.
    Dim body As String = Web.Text(web.Get("/guestaccess.aspx?Arg06=" & code))
    Assert.Contains("<form id=""passwordform""", body)
    Assert.Contains("Subject " & code, body)
    body = Open(web, code, "pw1")
    Assert.Contains("<h2 id=""subject"">Subject " & code & "</h2>", body)
    Assert.Contains("Hello <b>guest</b>", body)
    Assert.Contains("id=""signoff""", body)
    ' A successful open is audited once as Security.GuestAccess. The user name is "Guest:" plus
    ' the guest's address, Error is 0 and FileID is the package ID; the code's row is also marked
    ' Viewed.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.GuestAccess' AND Username='Guest:gus@guest.example' AND Error=0 AND FileID=(SELECT PkgID FROM guestfileaccess WHERE AccessCode=@p0)", code)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT Viewed FROM guestfileaccess WHERE AccessCode=@p0", code)))
    ' The guest session carries on without the access code.
    Assert.Contains("Subject " & code, Web.Text(web.Get("/guestaccess.aspx?Arg12=pkgview")))
  End Sub

  <Fact>
  Public Sub GuestDownloadsTheAttachmentOfHisPackageOnly()
    Dim code As String = MakePackage("pw1")
    Dim other As String = MakePackage("pw1")
    Dim web As New Web()
    Dim ids As New List(Of Long)
    ' Each of the two packages gets a five-byte attachment row and a file named by the
    ' attachment's ID. CreateDirectory does nothing when the folder already exists.
    For Each c As String In {code, other}
      Web.Sql("INSERT INTO attachments (PkgID, OriginalFilename, FileSize) SELECT PkgID, 'report.bin', 5 FROM guestfileaccess WHERE AccessCode=@p0", c)
      ids.Add(CLng(Web.Sql("SELECT MAX(ID) FROM attachments")))
      Dim folder As String = IO.Path.Combine(Web.Root, "src", "App_Data", "data", "attachments")
      IO.Directory.CreateDirectory(folder)
      IO.File.WriteAllBytes(IO.Path.Combine(folder, CStr(ids.Last())), New Byte() {1, 0, 255, 65, 10})
    Next
    ' The guest's own attachment is linked by its ID, with the ampersand escaped as &amp; inside
    ' the HTML.
    Assert.Contains("<a href=""DownloadFile.aspx?Transaction=guestattachment&amp;Arg01=" & ids(0) & """>report.bin</a>", Open(web, code, "pw1"))
    Dim response As System.Net.Http.HttpResponseMessage = web.Get("/DownloadFile.aspx?Transaction=guestattachment&Arg01=" & ids(0))
    Assert.Equal(New Byte() {1, 0, 255, 65, 10}, response.Content.ReadAsByteArrayAsync().Result)
    Assert.Equal("report.bin", response.Content.Headers.ContentDisposition.FileName.Trim(""""c))
    ' The other package's attachment is answered as not found in this guest's session.
    Assert.Contains("The attachment could not be found.", Web.Text(web.Get("/DownloadFile.aspx?Transaction=guestattachment&Arg01=" & ids(1))))
    ' A fresh Web has no guest session and is told it is not signed on.
    Assert.Contains("You are not signed on.", Web.Text(New Web().Get("/DownloadFile.aspx?Transaction=guestattachment&Arg01=" & ids(0))))
  End Sub

  <Fact>
  Public Sub WrongPasswordOrUnknownCodeIsRefusedAndAudited()
    Dim code As String = MakePackage("pw1")
    ' With a wrong password the form is shown again, the package is not, and a log row records
    ' Error 2025 with the message 'Incorrect password.'.
    Dim body As String = Open(New Web(), code, "nope")
    Assert.Contains("The password or validation code is not correct.", body)
    Assert.Contains("<form id=""passwordform""", body)
    Assert.DoesNotContain("id=""package""", body)
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.GuestAccess' AND Error=2025 AND Message='Incorrect password.' AND FileID=(SELECT PkgID FROM guestfileaccess WHERE AccessCode=@p0)", code)))
    ' The "x" prefix makes a code that matches no row, and the page answers it with the
    ' access-code form.
    body = Web.Text(New Web().Get("/guestaccess.aspx?Arg06=x" & code))
    Assert.Contains("That access code is not valid.", body)
    Assert.Contains("<form id=""accesscodeform""", body)
  End Sub

  <Fact>
  Public Sub SignOnPageHandsTheGuestOverAndBack()
    Dim code As String = MakePackage("pw1")
    Dim web As New Web()
    ' FromSignon=1 with a wrong password redirects to human.aspx for organisation 1 with the code
    ' in Arg06.
    Dim response As System.Net.Http.HttpResponseMessage = web.Post("/guestaccess.aspx", "Transaction", "msgpassword", "FromSignon", "1", "Arg02", code, "Arg06", code, "Arg01", "nope")
    Assert.Equal("/human.aspx?OrgID=1&Language=&Arg06=" & code, response.Headers.Location.ToString())
    Dim form As String = Web.Text(web.Get(response.Headers.Location.ToString()))
    ' The sign-on page keeps the code in a hidden Arg02 field for its next post.
    Assert.Contains("<input type=""hidden"" name=""Arg02"" value=""" & code & """>", form)
    ' The same post with the right password shows the package directly.
    Assert.Contains("Subject " & code, Web.Text(web.Post("/guestaccess.aspx", "Transaction", "msgpassword", "FromSignon", "1", "Arg02", code, "Arg06", code, "Arg01", "pw1")))
    ' Without an access code the page sends the visitor to the sign-on page, however the page's name is spelt.
    Assert.Equal("/human.aspx?OrgID=1&Language=", New Web().Get("/guestaccess.aspx").Headers.Location.ToString())
    Assert.Equal("/human.aspx?OrgID=1&Language=", New Web().Get("/GuestAccess.aspx").Headers.Location.ToString())
  End Sub

  <Fact>
  Public Sub GuestRepliesToTheSender()
    Dim code As String = MakePackage("pw1")
    Dim web As New Web()
    Open(web, code, "pw1")
    ' Arg12=pkgreply shows the reply form, with the subject prefilled as "Re: " plus the original
    ' subject and the sender shown by name and address.
    Dim form As String = Web.Text(web.Get("/guestaccess.aspx?Arg12=pkgreply"))
    Assert.Contains("value=""Re: Subject " & code & """", form)
    Assert.Contains("Sam Sender (sam@example.com)", form)
    ' The reply is posted with the form's token: Arg01 is the subject, Arg04 the body, Arg05 the
    ' send action and Arg08 an extra address.
    Dim body As String = Web.Text(web.Post("/guestaccess.aspx", "Transaction", "secmsgpost", "csrftoken", Token(form), "Arg01", "Re: " & code, "Arg04", "Thanks", "Arg05", "send", "Arg08", "boss@elsewhere.example"))
    Assert.Contains("Your package was sent.", body)
    Dim pkgID As Object = Web.Sql("SELECT ID FROM packages WHERE Subject=@p0", "Re: " & code)
    ' The reply goes to the sender's user name, and the guest's address becomes its sender
    ' address.
    Assert.Equal("1-sender", CStr(Web.Sql("SELECT Username FROM recipients WHERE PkgID=@p0", pkgID)))
    Assert.Equal("gus@guest.example", CStr(Web.Sql("SELECT SenderEmail FROM packages WHERE ID=@p0", pkgID)))
  End Sub

  <Fact>
  Public Sub SendingNeedsTheSessionsTokenAndNoReplyPackagesRefuseReplies()
    ' A NoReplyAll of 2 makes the page refuse the reply form.
    Dim code As String = MakePackage("pw1", 2)
    Dim web As New Web()
    Open(web, code, "pw1")
    Dim body As String = Web.Text(web.Get("/guestaccess.aspx?Arg12=pkgreply"))
    Assert.Contains("This package does not allow replies.", body)
    Assert.DoesNotContain("id=""reply""", body)
    ' A forged token is refused, and no package with that subject is stored.
    body = Web.Text(web.Post("/guestaccess.aspx", "Transaction", "secmsgpost", "csrftoken", "forged", "Arg01", "Forged " & code, "Arg04", "x", "Arg05", "send"))
    Assert.Contains("security token did not match", body)
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM packages WHERE Subject=@p0", "Forged " & code)))
  End Sub

  <Fact>
  Public Sub SelfProvisionedGuestComposesAndSendsWhereTheOrganisationAllowsIt()
    Dim web As New Web()
    Dim recipient As String = SignonTests.MakeUser("x")
    ' The code is self-provisioned for a real user, so opening it shows a compose form instead of
    ' a package.
    Dim code As String = MakePackage("pw1", 0, recipient)
    Dim form As String = Open(web, code, "pw1")
    Assert.Contains("<form id=""composeform""", form)
    ' Self-provision type 0 refuses the send and shows the compose form again. The second post
    ' uses the token of that refusal page, after type 1 allows sending.
    Web.Sql("UPDATE institutions SET GuestAccessSelfProvisionType=0 WHERE ID=1")
    form = Web.Text(web.Post("/guestaccess.aspx", "Transaction", "secmsgpost", "csrftoken", Token(form), "Arg01", "New " & code, "Arg04", "Files for you", "Arg05", "send"))
    Assert.Contains("This organization does not let guests send packages.", form)
    Assert.Contains("<form id=""composeform""", form)
    Web.Sql("UPDATE institutions SET GuestAccessSelfProvisionType=1 WHERE ID=1")
    Dim body As String = Web.Text(web.Post("/guestaccess.aspx", "Transaction", "secmsgpost", "csrftoken", Token(form), "Arg01", "New " & code, "Arg04", "Files for you", "Arg05", "send"))
    Assert.Contains("Your package was sent.", body)
    Assert.Contains("id=""selfprovisiondone""", body)
    ' The recipient is stored under the "1-" form of the user's login name.
    Assert.Equal("1-" & recipient, CStr(Web.Sql("SELECT r.Username FROM recipients r JOIN packages p ON p.ID=r.PkgID WHERE p.Subject=@p0", "New " & code)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT Viewed FROM guestfileaccess WHERE AccessCode=@p0", code)))
  End Sub

  <Fact>
  Public Sub SignOffEndsTheGuestSession()
    Dim code As String = MakePackage("pw1")
    Dim web As New Web()
    Open(web, code, "pw1")
    ' The guest session is a usersessions row keyed by the access code.
    Dim sessions As String = "SELECT COUNT(*) FROM usersessions WHERE AccessCode=@p0"
    Assert.Equal(1L, CLng(Web.Sql(sessions, code)))
    Dim response As System.Net.Http.HttpResponseMessage = web.Get("/guestaccess.aspx?Transaction=signoff")
    ' Signing off answers 302 Found toward the organisation's page and removes the session row.
    Assert.Equal(System.Net.HttpStatusCode.Found, response.StatusCode)
    Assert.Contains("OrgID=1", response.Headers.Location.ToString())
    Assert.Equal(0L, CLng(Web.Sql(sessions, code)))
    ' After signing off, the same code asks for the password again.
    Dim body As String = Web.Text(web.Get("/guestaccess.aspx?Arg06=" & code))
    Assert.Contains("<form id=""passwordform""", body)
    Assert.DoesNotContain("id=""package""", body)
  End Sub

End Class
