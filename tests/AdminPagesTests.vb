Imports System.Drawing
Imports System.Net
Imports System.Net.Http
Imports Xunit

Public Class AdminPagesTests

  ''' <summary>A new organisation with an administrator (30) signed on, bob and carol, and their transfers in the log.</summary>
  Private Shared Function NewOrg(ByRef org As Integer, ByRef token As String, Optional permission As Integer = 30) As Web
    org = CInt(Web.Sql("INSERT INTO institutions (Name) VALUES ('Graphs'); SELECT LAST_INSERT_ID()"))
    Dim name As String = SignonTests.MakeUser("pw", "UPDATE users SET Permission=" & permission & ", InstID=" & org & " WHERE Username=@p0")
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, RealName) VALUES (CONCAT(@p0, '-bob'), 'bob', @p0, 'Bob Builder'), (CONCAT(@p0, '-carol'), 'carol', @p0, 'Carol Singer');" &
            "INSERT INTO log (LogTime, Action, InstID, Username, Error, XferSize) VALUES (NOW(), 'File.Upload', @p0, CONCAT(@p0, '-bob'), 0, 120000)," &
            "(NOW() - INTERVAL 1 DAY, 'File.Upload', @p0, CONCAT(@p0, '-bob'), 0, 50000), (NOW() - INTERVAL 2 DAY, 'File.Download', @p0, CONCAT(@p0, '-carol'), 0, 300000)," &
            "(NOW(), 'File.Download', @p0, CONCAT(@p0, '-carol'), 0, 70000), (NOW() - INTERVAL 3 DAY, 'File.Upload', @p0, CONCAT(@p0, '-carol'), 1, 9000);" &
            "INSERT INTO folders (InstID, FolderPath) VALUES (@p0, '/Home/bob'); INSERT INTO files (InstID, FolderID, FileSize) VALUES (@p0, LAST_INSERT_ID(), 4096)", org)
    Dim client As New Web()
    ' Signs on through human.aspx with the OrgID, so the session belongs to the new organisation.
    Dim body As String = Web.Text(client.Post("/human.aspx", "Transaction", "signon", "LoginName", name, "Password", "pw", "OrgID", CStr(org)))
    ' The CSRF token is scraped from the page's csrftoken meta tag. When the tag is missing, the
    ' failed group's Value is "", so token comes back empty rather than Nothing.
    token = System.Text.RegularExpressions.Regex.Match(body, "name=""csrftoken"" content=""([^""]*)""").Groups(1).Value
    Return client
  End Function

  ''' <summary>The GIF's palette rounds colours a little (255 becomes 248).</summary>
  Private Shared Function Near(a As Color, b As Color) As Boolean
    ' Allows up to 16 per channel. The palette's 248 for 255 differs by only 7, so it still counts
    ' as a match.
    Return Math.Abs(CInt(a.R) - b.R) <= 16 AndAlso Math.Abs(CInt(a.G) - b.G) <= 16 AndAlso Math.Abs(CInt(a.B) - b.B) <= 16
  End Function

  ''' <summary>
  ''' Scans every pixel with GetPixel and counts those near the wanted colour. Callers only test for
  ''' more than zero, meaning the colour appears somewhere.
  ''' </summary>
  Private Shared Function Pixels(gif As Byte(), wanted As Color) As Integer
    Dim count As Integer = 0
    Using bmp As New Bitmap(New IO.MemoryStream(gif))
      For x As Integer = 0 To bmp.Width - 1
        For y As Integer = 0 To bmp.Height - 1
          If Near(bmp.GetPixel(x, y), wanted) Then count += 1
        Next
      Next
    End Using
    Return count
  End Function

  <Fact>
  Public Sub EachGraphIsAGifOfExactlyItsLengthShowingTheData()
    Dim org As Integer, token As String = ""
    Dim web As Web = NewOrg(org, token)
    ' Each key is the Arg01 value, with any further ArgNN parameters carried in the key itself,
    ' since it is pasted into the query string. Each value lists the colours that graph must show.
    ' Even the key "other" must give a GIF with green in it.
    Dim kinds As New Dictionary(Of String, Color()) From {
      {"transfercount", {Color.Red, Color.Blue}}, {"transferbytes", {Color.Red, Color.Blue}}, {"folderbytes", {Color.Green}},
      {"topuploaders", {Color.Red}}, {"topdownloaders", {Color.Blue}},
      {"currentdiskusage&Arg04=300&Arg05=10&Arg06=20&Arg07=30&Arg08=5&Arg09=35", {Color.Green, Color.Purple}},
      {"memorygraph&Arg04=300&Arg05=0,10,20,15&Arg06=a,b,c,d&Arg07=40", {Color.Green}}, {"cpugraph&Arg04=300&Arg05=0,10,50,15&Arg06=a,b,c,d&Arg07=100", {Color.Blue}},
      {"xfercountgraph&Arg04=300&Arg05=0,1,3,2&Arg06=0,2,1,4&Arg07=a,b,c,d&Arg08=5", {Color.Red, Color.Blue}},
      {"xfersizegraph&Arg04=300&Arg05=0,100,300,200&Arg06=0,200,100,400&Arg07=a,b,c,d&Arg08=500", {Color.Red, Color.Blue}}, {"other", {Color.Green}}}
    For Each kind In kinds
      ' Arg02 picks the organisation whose data is drawn.
      Dim response As HttpResponseMessage = web.Get("/ViewGraph.aspx?Arg01=" & kind.Key & "&Arg02=" & org)
      Dim gif As Byte() = response.Content.ReadAsByteArrayAsync().Result
      Assert.Equal("image/gif", response.Content.Headers.ContentType.MediaType)
      ' Checking "GIF8" accepts both the GIF87a and the GIF89a header.
      Assert.Equal("GIF8", System.Text.Encoding.ASCII.GetString(gif, 0, 4))
      ' A GIF ends with its trailer byte: no padding follows.
      Assert.Equal(&H3B, CInt(gif(gif.Length - 1)))
      For Each c As Color In kind.Value
        Assert.True(Pixels(gif, c) > 0, kind.Key & " has no " & c.Name)
      Next
    Next
    ' Bob's 170,000 bytes of uploads make a bar as wide as the graph; carol's failed one is not counted.
    Using bmp As New Bitmap(New IO.MemoryStream(web.Get("/ViewGraph.aspx?Arg01=topuploaders&Arg02=" & org).Content.ReadAsByteArrayAsync().Result))
      Assert.Equal(30, bmp.Height)
      ' The point five pixels in from the right edge, on row 21, must be red, so bob's bar has to
      ' reach almost the full width of the 30-pixel-high image.
      Assert.True(Near(Color.Red, bmp.GetPixel(bmp.Width - 5, 21)))
    End Using
  End Sub

  <Fact>
  Public Sub AGraphIsRefusedToAPlainUserAndWithoutASession()
    Dim org As Integer, token As String = ""
    ' With permission 10, the same signed-on session gets no picture.
    Dim web As Web = NewOrg(org, token, 10)
    For Each kind As String In {"transfercount", "topuploaders"}
      Dim gif As Byte() = web.Get("/ViewGraph.aspx?Arg01=" & kind & "&Arg02=" & org).Content.ReadAsByteArrayAsync().Result
      ' All is also true for an empty array, so a body with no bytes passes as well as one of only
      ' zero bytes.
      Assert.True(gif.All(Function(b) b = 0), kind)
    Next
    Dim body As String = Web.Text(New Web().Get("/ViewGraph.aspx?Arg01=transfercount&Arg02=" & org))
    ' Without a session the page answers with text instead of image bytes.
    Assert.Contains("The graph could not be drawn: You are not signed on.", body)
  End Sub

  <Fact>
  Public Sub ReportComesAsAnAttachmentInItsFormat()
    Dim org As Integer, token As String = ""
    Dim web As Web = NewOrg(org, token)
    ' 'Uploads' is a CSV report of File.Upload rows over 2 days. 'All' is an HTML report with no
    ' action filter and 0 days.
    Web.Sql("INSERT INTO reports (InstID, Name, Format, Actions, Days) VALUES (@p0, 'Uploads', 'csv', 'File.Upload', 2), (@p0, 'All', 'html', '', 0)", org)
    Dim response As HttpResponseMessage = web.Get("/DownloadReport.aspx?Arg01=Uploads&csrftoken=" & token)
    Assert.Equal("text/csv", response.Content.Headers.ContentType.MediaType)
    Assert.Equal("attachment", response.Content.Headers.ContentDisposition.DispositionType)
    Assert.Equal("""Uploads.csv""", response.Content.Headers.ContentDisposition.FileName)
    ' Trimming and splitting on CRLF or LF gives the header line followed by one line per row.
    Dim lines As String() = Web.Text(response).Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None)
    Assert.Equal("LogTime,Username,Action,Error,XferSize,InstID", lines(0))
    ' Three lines: the header and bob's two uploads (now and a day ago). carol's upload, three
    ' days old and failed, falls outside the 2 days.
    Assert.Equal(3, lines.Length)
    ' The last line is bob's 120000-byte upload from now, so the rows are expected oldest first.
    ' Its quoted fields end with Username, Action, Error, XferSize and InstID.
    Assert.EndsWith("""" & org & "-bob"",""File.Upload"",""0"",""120000"",""" & org & """", lines(2))
    response = web.Get("/DownloadReport.aspx?Arg01=All&csrftoken=" & token)
    Assert.Equal("text/html", response.Content.Headers.ContentType.MediaType)
    ' The Replace makes the expected cell "<td><org>-carol</td>", so the unfiltered report must
    ' list carol's rows.
    Assert.Contains("<td>Bob Builder</td>".Replace("Bob Builder", org & "-carol"), Web.Text(response))
    ' The reportexport transaction gives the report's definition as XML, not its rows.
    response = web.Get("/DownloadReport.aspx?Transaction=reportexport&Arg01=Uploads&csrftoken=" & token)
    Assert.Equal("""ReportExport.xml""", response.Content.Headers.ContentDisposition.FileName)
    Assert.Contains("<Report><Name>Uploads</Name><Format>csv</Format><Actions>File.Upload</Actions><Days>2</Days></Report>", Web.Text(response))
  End Sub

  <Fact>
  Public Sub AReportIsRefusedWithAWrongTokenToAPlainUserAndWhenUnknown()
    Dim org As Integer, token As String = ""
    Dim web As Web = NewOrg(org, token)
    Web.Sql("INSERT INTO reports (InstID, Name) VALUES (@p0, 'Mine')", org)
    ' Prefixing "x" spoils the token: the page must answer with error 2050 and show none of the
    ' report.
    Dim body As String = Web.Text(web.Get("/DownloadReport.aspx?Arg01=Mine&csrftoken=x" & token))
    Assert.StartsWith("An error occurred: 2050 ", body)
    Assert.DoesNotContain("LogTime", body)
    ' The unknown name comes back HTML-encoded, its quotes written as &#39;.
    Assert.Equal("An error occurred: 2850 Unable to locate report &#39;Other&#39;", Web.Text(web.Get("/DownloadReport.aspx?Arg01=Other&csrftoken=" & token)))
    ' NewOrg overwrites token with the plain user's own valid token, so only the permission can
    ' cause the 2020 refusal.
    Dim plain As Web = NewOrg(org, token, 10)
    Assert.Equal("An error occurred: 2020 You are not allowed to view or run reports.", Web.Text(plain.Get("/DownloadReport.aspx?Arg01=Mine&csrftoken=" & token)))
  End Sub

  <Fact>
  Public Sub CertificateComesAsACerFileAndIsRefusedToAPlainUser()
    Dim org As Integer, token As String = ""
    Dim web As Web = NewOrg(org, token)
    Dim file As String = IO.Path.GetTempFileName()
    ' Makes a throw-away self-signed certificate in DER form, valid for 2 days, and discards the
    ' key. This needs openssl on the PATH and a /dev/null.
    Process.Start(New ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout /dev/null -subj /CN=SP -days 2 -outform der -out " & file) With {.UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
    Dim der As Byte() = IO.File.ReadAllBytes(file)
    ' The thumbprint is the hex SHA-1 of the DER bytes and serves as the row's HashID.
    Dim hash As String = New System.Security.Cryptography.X509Certificates.X509Certificate2(der).Thumbprint
    Web.Sql("INSERT INTO instcerts (HashID, InstID, CertType, CertData) VALUES (@p0, @p1, 10, @p2)", hash, org, Convert.ToBase64String(der))
    Dim response As HttpResponseMessage = web.Get("/DownloadCert.aspx?Arg01=" & hash)
    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    Assert.Equal("application/pkix-cert", response.Content.Headers.ContentType.MediaType)
    ' A CertType 10 row must download under the name Org<org>_ServiceProvider_SigningCert.cer.
    Assert.Equal("""Org" & org & "_ServiceProvider_SigningCert.cer""", response.Content.Headers.ContentDisposition.FileName)
    Assert.Equal(der, response.Content.ReadAsByteArrayAsync().Result)
    ' Prefixing "0" gives a HashID with no row, and that is answered 403 as well, not 404.
    Assert.Equal(HttpStatusCode.Forbidden, web.Get("/DownloadCert.aspx?Arg01=0" & hash).StatusCode)
    Dim plainOrg As Integer
    ' Plain users of another organisation, and callers with no session at all, are both refused.
    Assert.Equal(HttpStatusCode.Forbidden, NewOrg(plainOrg, token, 10).Get("/DownloadCert.aspx?Arg01=" & hash).StatusCode)
    Assert.Equal(HttpStatusCode.Forbidden, New Web().Get("/DownloadCert.aspx?Arg01=" & hash).StatusCode)
  End Sub

End Class
