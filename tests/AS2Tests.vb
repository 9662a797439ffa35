Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Xunit

Public Class AS2Tests

  ''' <summary>
  ''' Builds one POST to AS2Receiver.aspx and leaves it to the caller to wait on the task. AS2-To is
  ''' always "DMZ", and each call gets a fresh Message-ID, which MessageID later reads back.
  ''' AS2-From is sent only when from is not Nothing, so a test can leave it out. extraHeaders holds
  ''' header names and values in turn, and query is appended to the page path as given.
  ''' </summary>
  Private Shared Function AS2Post(from As String, body As String, Optional extraHeaders As String() = Nothing, Optional query As String = "") As Task(Of HttpResponseMessage)
    Dim request As New HttpRequestMessage(HttpMethod.Post, Web.BaseUrl & "/AS2Receiver.aspx" & query) With {.Content = New StringContent(body)}
    If from IsNot Nothing Then request.Headers.Add("AS2-From", from)
    request.Headers.Add("AS2-To", "DMZ")
    request.Headers.Add("Message-ID", "<" & Guid.NewGuid().ToString("N") & "@partner>")
    ' Walks the pairs two at a time: for {"A","1","B","2"} Length is 4, so i takes 0 and 2. A lone
    ' trailing name is skipped, and Nothing becomes an empty array, whose bound of -2 runs no
    ' pass.
    For i As Integer = 0 To If(extraHeaders, {}).Length - 2 Step 2
      request.Headers.Add(extraHeaders(i), extraHeaders(i + 1))
    Next
    Return New Web().Client.SendAsync(request)
  End Function

  ''' <summary>
  ''' Gives each test its own sender, "partner" plus 8 hex digits, so the folder and log queries
  ''' only see rows made by that test, even against a database reused between runs.
  ''' </summary>
  Private Shared Function Partner() As String
    Return "partner" & Guid.NewGuid().ToString("N").Substring(0, 8)
  End Function

  ''' <summary>
  ''' Looks up the stored message by the folder the receiver is expected to make: named after the
  ''' partner, FolderType 28, path "/AS2/" plus the name, holding a file whose original name is 'AS2
  ''' Data'.
  ''' </summary>
  Private Shared Function FileOf(partnerName As String) As Object
    Return Web.Sql("SELECT x.ID FROM files x JOIN folders f ON f.ID=x.FolderID WHERE f.Name=@p0 AND f.FolderType=28 AND f.FolderPath=CONCAT('/AS2/', @p0) AND x.OriginalFilename='AS2 Data'", partnerName)
  End Function

  <Fact>
  Public Sub AnAS2PostIsStoredInTheSendersFolderMadeWhenMissing()
    Dim name As String = Partner()
    ' The sender is posted in double quotes, yet FileOf searches for the bare name, so the test
    ' expects the receiver to drop the quotes from the folder name.
    Dim response As HttpResponseMessage = AS2Post("""" & name & """", "EDI body 1").Result
    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    Assert.Equal("200 OK", Web.Text(response))
    Dim stored As String = WebPostTests.StoredText(FileOf(name))
    ' The stored text keeps the header as it was sent, quotes included.
    Assert.Contains("AS2-From: """ & name & """", stored, StringComparison.OrdinalIgnoreCase)
    Assert.EndsWith(vbCrLf & "EDI body 1", stored)
    ' A second message goes into the same folder.
    AS2Post(name, "EDI body 2").Wait()
    ' The second post sends the name without quotes, and exactly one folder of that name must
    ' exist, so the quoted and unquoted forms must land in the same folder.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM folders WHERE Name=@p0", name)))
  End Sub

  ''' <summary>
  ''' The Message-ID is generated inside AS2Post, so it is read back from the request the response
  ''' answers.
  ''' </summary>
  Private Shared Function MessageID(response As HttpResponseMessage) As String
    Return response.RequestMessage.Headers.GetValues("Message-ID").Single()
  End Function

  <Fact>
  Public Sub ASynchronousPostGetsItsReceiptInTheReply()
    Dim name As String = Partner()
    Dim watch As Stopwatch = Stopwatch.StartNew()
    Dim response As HttpResponseMessage = AS2Post(name, "EDI", {"Disposition-Notification-To", "mdn@partner",
      "Disposition-Notification-Options", "signed-receipt-protocol=optional, pkcs7-signature; signed-receipt-micalg=optional, sha256, sha1"}).Result
    ' A synchronous receipt must come back in the reply itself, within 20 seconds of sending.
    Assert.InRange(watch.Elapsed.TotalSeconds, 0, 20)
    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    Dim mdn As String = Web.Text(response)
    Assert.Contains("Original-Message-ID: " & MessageID(response) & vbCrLf, mdn)
    ' The expected MIC is the base64 SHA-256 of the three body bytes "EDI" followed by ", sha256".
    ' Of the algorithms offered ("sha256, sha1"), the receiver must pick the first.
    Assert.Contains("Received-Content-MIC: " & Convert.ToBase64String(System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("EDI"))) & ", sha256" & vbCrLf, mdn)
    Assert.Contains("Disposition: automatic-action/MDN-sent-automatically; processed", mdn)
    ' In the receipt the roles swap, so the partner becomes AS2-To.
    Assert.Equal(name, response.Headers.GetValues("AS2-To").Single())
    Assert.StartsWith("multipart/report; report-type=disposition-notification; boundary=", response.Content.Headers.GetValues("Content-Type").Single())
    ' The message stays in the sender's folder.
    Dim fileID As Object = FileOf(name)
    Assert.Equal(0, CInt(Web.Sql("SELECT Deleted FROM files WHERE ID=@p0", fileID)))
    ' Exactly one successful upload entry must exist for the stored file. The ID is passed as a
    ' string for this query.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='File.Upload' AND FileID=@p0 AND Error=0", CStr(fileID))))
  End Sub

  <Fact>
  Public Sub AnAsynchronousReceiptIsPostedToTheReceiptDeliveryOption()
    ' Binding to port 0 makes the system pick a free port. The listener is stopped again so that
    ' HttpListener can claim that port for the receipt URL.
    Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
    free.Start()
    Dim url As String = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/mdn/"
    free.Stop()
    Using listener As New HttpListener()
      listener.Prefixes.Add(url)
      listener.Start()
      ' Waiting for a request starts before the post, so the receiver's receipt post is caught
      ' whenever it arrives.
      Dim receipt As Task(Of HttpListenerContext) = listener.GetContextAsync()
      Dim name As String = Partner()
      ' With Receipt-Delivery-Option set, the reply body is only "200 OK", and the receipt goes to
      ' the URL instead.
      Dim response As HttpResponseMessage = AS2Post(name, "EDI", {"Disposition-Notification-To", "mdn@partner", "Receipt-Delivery-Option", url}).Result
      Assert.Equal("200 OK", Web.Text(response))
      Assert.True(receipt.Wait(20000))
      Dim mdn As String = New IO.StreamReader(receipt.Result.Request.InputStream).ReadToEnd()
      ' Closing the listener's response answers the receiver's receipt post.
      receipt.Result.Response.Close()
      Assert.Equal(name, receipt.Result.Request.Headers("AS2-To"))
      Assert.StartsWith("multipart/report; report-type=disposition-notification; boundary=", receipt.Result.Request.ContentType)
      Assert.Contains("Original-Message-ID: " & MessageID(response) & vbCrLf, mdn)
      ' This request sends no Disposition-Notification-Options, and the receipt must then carry no
      ' MIC.
      Assert.DoesNotContain("Received-Content-MIC", mdn)
    End Using
  End Sub

  <Fact>
  Public Sub OnlyPostIsAccepted()
    Dim response As HttpResponseMessage = New Web().Get("/AS2Receiver.aspx")
    Assert.Equal(HttpStatusCode.MethodNotAllowed, response.StatusCode)
    Assert.Equal("Method not Supported", Web.Text(response))
  End Sub

  <Fact>
  Public Sub APostWithoutAS2FromOrWithAnUnknownOrgIsRefused()
    Dim response As HttpResponseMessage = AS2Post(Nothing, "EDI").Result
    ' Only the first refusal's status code is checked. For the second, only the text is checked,
    ' for an OrgID taken to be unused.
    Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
    Assert.Equal("500 User Error: Probably not a valid AS2 post", Web.Text(response))
    Assert.Equal("500 User Error: Not a valid OrgID", Web.Text(AS2Post(Partner(), "EDI", query:="?OrgID=99999").Result))
  End Sub

End Class
