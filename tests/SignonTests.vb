Imports System.Diagnostics
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

Public Class SignonTests

  ''' <summary>A user of the default organisation with this password; answers the login name.</summary>
  Friend Shared Function MakeUser(password As String, Optional extraSql As String = "") As String
    ' The name is "so" plus ten hex digits of a new GUID, so each call gets a login that no other
    ' test shares.
    Dim name As String = "so" & Guid.NewGuid().ToString("N").Substring(0, 10)
    ' Username is "1-" plus the login name. The stored password is the lower-case hex SHA-256 of
    ' the salt 'pepper' followed by the password.
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Salt, Password) " &
            "VALUES (CONCAT('1-', @p0), @p0, 1, 10, CONCAT('Real ', @p0), 'pepper', LOWER(SHA2(CONCAT('pepper', @p1), 256)))", name, password)
    ' The extra statement gets the "1-" Username as @p0, so it changes only this user, and only
    ' after the insert.
    If extraSql <> "" Then Web.Sql(extraSql, "1-" & name)
    Return name
  End Function

  Private Shared Function SignOn(web As Web, name As String, password As String) As String
    Return Web.Text(web.Post("/human.aspx", "Transaction", "signon", "LoginName", name, "Password", password))
  End Function

  <Fact>
  Public Sub SignOnFormShows()
    Dim body As String = Web.Text(New Web().Get("/human.aspx"))
    Assert.Contains("<form id=""signon""", body)
    Assert.Contains("name=""Password""", body)
    ' An organisation ID too large for an ID is no ID: the default organisation's form shows.
    Assert.Contains("<input type=""hidden"" name=""OrgID"" value=""1"">", Web.Text(New Web().Get("/human.aspx?OrgID=99999999999")))
  End Sub

  <Fact>
  Public Sub WrongPasswordShowsTheErrorAndWritesAnAuditRow()
    Dim name As String = MakeUser("right")
    Dim body As String = SignOn(New Web(), name, "wrong")
    Assert.Contains("Invalid username or password.", body)
    Assert.Contains("<form id=""signon""", body)
    ' The failed attempt is logged under the login name as typed, not under the "1-" Username,
    ' with error 2025; one attempt gives exactly one row.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.SignOn' AND Username=@p0 AND Error=2025", name)))
  End Sub

  <Fact>
  Public Sub RightPasswordSignsOnAndTheSessionKeepsTheUser()
    Dim name As String = MakeUser("right")
    Dim web As New Web()
    Assert.Contains("<span id=""loginname"">" & name & "</span>", SignOn(web, name, "right"))
    ' A later plain GET on the same client still shows the user, so the sign-on lives in the
    ' session that its cookie jar carries.
    Assert.Contains("<span id=""realname"">Real " & name & "</span>", Web.Text(web.Get("/human.aspx")))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", "1-" & name)))
  End Sub

  <Fact>
  Public Sub SignOnMovesTheSessionToANewIDAndTheOldOneCarriesNoUser()
    Dim name As String = MakeUser("right")
    Dim web As New Web()
    web.Get("/human.aspx")
    ' The first GET, made before sign-on, gives the client its session cookie; that value is kept
    ' so it can be replayed.
    Dim oldId As String = web.Cookies.GetCookies(New Uri(Web.BaseUrl))("ASP.NET_SessionId").Value
    SignOn(web, name, "right")
    ' Before the browser's next request, the old ID carries neither the user nor a row.
    Dim fixated As New Web()
    ' A second client with an empty jar holds only the old ID, so it presents the session as it
    ' was before sign-on.
    fixated.Cookies.Add(New Uri(Web.BaseUrl), New System.Net.Cookie("ASP.NET_SessionId", oldId))
    Assert.Contains("<form id=""signon""", Web.Text(fixated.Get("/human.aspx")))
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE SessionID=@p0", oldId)))
    Assert.Contains("<span id=""loginname"">" & name & "</span>", Web.Text(web.Get("/human.aspx")))
    ' By now the signed-on client's cookie differs from the one it had before sign-on, and the old
    ' ID still shows no user afterwards.
    Assert.NotEqual(oldId, web.Cookies.GetCookies(New Uri(Web.BaseUrl))("ASP.NET_SessionId").Value)
    Assert.Contains("<form id=""signon""", Web.Text(fixated.Get("/human.aspx")))
  End Sub

  <Fact>
  Public Sub SignOffEndsTheSession()
    Dim name As String = MakeUser("right")
    Dim web As New Web()
    SignOn(web, name, "right")
    Dim body As String = Web.Text(web.Get("/human.aspx?Transaction=signoff"))
    Assert.Contains("You have signed off.", body)
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", "1-" & name)))
    ' The sign-off row uses the "1-" Username, unlike the failed sign-on row, which uses the login
    ' name.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.SignOff' AND Username=@p0", "1-" & name)))
    body = Web.Text(web.Get("/human.aspx"))
    Assert.Contains("<form id=""signon""", body)
    Assert.DoesNotContain("You have signed off.", body)
  End Sub

  <Fact>
  Public Sub ADisabledOrAddressBoundAccountIsRefusedEvenWithTheRightPassword()
    ' The update runs after the insert, so the password still matches and only the status refuses
    ' the sign-on.
    Dim disabled As String = MakeUser("right", "UPDATE users SET Status='disabled' WHERE Username=@p0")
    Assert.Contains("Your account is disabled.", SignOn(New Web(), disabled, "right"))
    Dim bound As String = MakeUser("right", "UPDATE users SET AllowedIPs='10.9.8.7' WHERE Username=@p0")
    Dim body As String = SignOn(New Web(), bound, "right")
    Assert.Contains("is not allowed for this account.", body)
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Username=@p0 AND Error=2977", bound)))
  End Sub

  <Fact>
  Public Sub AStatusLeftInTheSessionByARedirectIsShownOnce()
    ' A SAML response that is no response: the handler keeps a warning in the session and redirects here.
    Dim web As New Web()
    ' The base64 of a bare <x/> element is posted. Because the client follows no redirects, the
    ' redirect response itself comes back.
    Dim redirect As System.Net.Http.HttpResponseMessage = web.Post("/1/saml-sso-post.ashx", "SAMLResponse", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<x/>")))
    Assert.Contains("/human.aspx?", redirect.Headers.Location.ToString())
    ' The Location is fetched with the same HttpClient, so the session cookie set by the handler
    ' goes along.
    Dim body As String = Web.Text(web.Client.GetAsync(redirect.Headers.Location).Result)
    Assert.Contains("<div class=""status statusWarning"">", body)
    ' A second visit shows no status at all, because showing the warning took it out of the
    ' session.
    Assert.DoesNotContain("<div class=""status", Web.Text(web.Get("/human.aspx")))
  End Sub

  Private Shared Function Run(exe As String, args As String) As String
    Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
    Using p As Process = Process.Start(psi)
      ' Standard output is read to its end before waiting, since waiting first could block the
      ' child on a full pipe. Standard error is not returned.
      Dim output As String = p.StandardOutput.ReadToEnd()
      p.WaitForExit()
      Return output
    End Using
  End Function

  ''' <summary>A client certificate with CN=name from the start's client CA, as dir/c.pem and dir/c.key; answers dir.</summary>
  Private Shared Function MakeClientCert(name As String) As String
    Dim dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), name)).FullName
    Dim ca As String = IO.Path.Combine(Web.Root, ".run", "tls", "client-ca")
    Run("openssl", $"req -newkey rsa:2048 -nodes -subj /CN={name} -keyout {dir}/c.key -out {dir}/c.csr")
    ' The client CA's .pem and .key sign the request for one day. The serial is the current tick
    ' count, so certificates made one after another differ.
    Run("openssl", $"x509 -req -in {dir}/c.csr -CA {ca}.pem -CAkey {ca}.key -set_serial {DateTime.Now.Ticks} -days 1 -out {dir}/c.pem")
    Return dir
  End Function

  <Fact>
  Public Sub ARegisteredClientCertificateSignsOnThroughCertToUserAndHumancc()
    Dim name As String = MakeUser("not used")
    Dim dir As String = MakeClientCert(name)
    ' GetCertHashString answers the SHA-1 hash as hex; certinfo rows with DataType '1' carry that
    ' hash.
    Dim hash As String = New X509Certificate2($"{dir}/c.pem").GetCertHashString()
    ' From here on, organisation 1 takes usernames from client certificates; nothing resets the
    ' setting.
    Web.Sql("UPDATE institutions SET AllowUsernameFromClientCert=1 WHERE ID=1")
    Web.Sql("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, CertData) VALUES (@p0, @p1, 1, '1', '1', @p2)", name, "1-" & name, hash)
    ' The HTTPS port is the HTTP port plus 2000: with the default 8080 it is 10080.
    Dim https As String = "https://127.0.0.1:" & (New Uri(Web.BaseUrl).Port + 2000)
    ' -s silences progress, -k skips verifying the server certificate, -L follows redirects, and
    ' --cert with --key presents the client certificate.
    Dim curl As String = $"-sk -L --cert {dir}/c.pem --key {dir}/c.key"
    ' certtouser.aspx finds the user by the certificate's hash and hands over to humancc.aspx, which signs on.
    Assert.Contains("<span id=""loginname"">" & name & "</span>", Run("curl", $"{curl} -c {dir}/jar1 -b {dir}/jar1 {https}/certtouser.aspx"))
    ' A sign-on on humancc.aspx needs no password with the certificate, and fails without it.
    Assert.Contains("<span id=""loginname"">" & name & "</span>", Run("curl", $"{curl} -d Transaction=signon&LoginName={name} {https}/humancc.aspx"))
    Assert.Contains("Invalid username or password.", Run("curl", $"-sk -d Transaction=signon&LoginName={name} {https}/humancc.aspx"))
  End Sub

  <Fact>
  Public Sub AUserFoundByARegisteredCertificateCNSignsOnOnlyAsThatUserWithThatCertificate()
    Dim name As String = MakeUser("not used")
    Dim other As String = MakeUser("not used")
    Dim dir As String = MakeClientCert("cn" & name)
    Web.Sql("UPDATE institutions SET AllowUsernameFromClientCert=1 WHERE ID=1")
    ' Here DataType is '2' and CertData is the CN, "cn" plus the login name, so the user is found
    ' by CN and not by hash.
    Web.Sql("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, CertData) VALUES (@p0, @p1, 1, '1', '2', @p2)", name, "1-" & name, "cn" & name)
    Dim https As String = "https://127.0.0.1:" & (New Uri(Web.BaseUrl).Port + 2000)
    Dim curl As String = $"-sk --cert {dir}/c.pem --key {dir}/c.key -c {dir}/jar -b {dir}/jar"
    Assert.Contains("<span id=""loginname"">" & name & "</span>", Run("curl", $"{curl} -L {https}/certtouser.aspx"))
    ' What certtouser.aspx found holds for the one sign-on after it, for that user alone.
    Run("curl", $"{curl} {https}/certtouser.aspx")
    Assert.Contains("Invalid username or password.", Run("curl", $"{curl} -d Transaction=signon&LoginName={other} {https}/humancc.aspx"))
    ' The find was used up by the attempt for the other user, so even the found user's sign-on now
    ' fails.
    Assert.Contains("Invalid username or password.", Run("curl", $"{curl} -d Transaction=signon&LoginName={name} {https}/humancc.aspx"))
  End Sub

End Class
