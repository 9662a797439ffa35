Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Xunit

Public Class AS2Tests

  Private Shared Function AS2Post(from As String, body As String, Optional extraHeaders As String() = Nothing, Optional query As String = "") As Task(Of HttpResponseMessage)
    Dim request As New HttpRequestMessage(HttpMethod.Post, Web.BaseUrl & "/AS2Receiver.aspx" & query) With {.Content = New StringContent(body)}
    If from IsNot Nothing Then request.Headers.Add("AS2-From", from)
    request.Headers.Add("AS2-To", "DMZ")
    request.Headers.Add("Message-ID", "<" & Guid.NewGuid().ToString("N") & "@partner>")
    For i As Integer = 0 To If(extraHeaders, {}).Length - 2 Step 2
      request.Headers.Add(extraHeaders(i), extraHeaders(i + 1))
    Next
    Return New Web().Client.SendAsync(request)
  End Function

  Private Shared Function Partner() As String
    Return "partner" & Guid.NewGuid().ToString("N").Substring(0, 8)
  End Function

  Private Shared Function FileOf(partnerName As String) As Object
    Return Web.Sql("SELECT x.ID FROM files x JOIN folders f ON f.ID=x.FolderID WHERE f.Name=@p0 AND f.FolderType=28 AND f.FolderPath=CONCAT('/AS2/', @p0) AND x.OriginalFilename='AS2 Data'", partnerName)
  End Function

  <Fact>
  Public Sub AnAS2PostIsStoredInTheSendersFolderMadeWhenMissing()
    Dim name As String = Partner()
    Dim response As HttpResponseMessage = AS2Post("""" & name & """", "EDI body 1").Result
    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    Assert.Equal("200 OK", Web.Text(response))
    Dim stored As String = WebPostTests.StoredText(FileOf(name))
    Assert.Contains("AS2-From: """ & name & """", stored, StringComparison.OrdinalIgnoreCase)
    Assert.EndsWith(vbCrLf & "EDI body 1", stored)
    ' A second message goes into the same folder.
    AS2Post(name, "EDI body 2").Wait()
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM folders WHERE Name=@p0", name)))
  End Sub

  <Fact>
  Public Sub ASynchronousMDNIsAnsweredOnceItIsHandedIn()
    Dim name As String = Partner()
    Dim waiting As Task(Of HttpResponseMessage) = AS2Post(name, "EDI", {"Disposition-Notification-To", "mdn@partner"})
    Dim fileID As Object = Nothing
    For i As Integer = 1 To 50
      fileID = FileOf(name)
      If fileID IsNot Nothing AndAlso CInt(Web.Sql("SELECT UploadComplete FROM files WHERE ID=@p0", fileID)) = 1 Then Exit For
      Threading.Thread.Sleep(200)
    Next
    Dim mdn As String = "----=_b7" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Received" & vbCrLf & "----=_b7--"
    Dim handIn As String = "<Receipt><MDN>" & mdn.Replace(vbCrLf, vbLf) & "</MDN><ReceiptHeaders></ReceiptHeaders></Receipt>"
    Assert.Contains("<ErrorCode>0</ErrorCode>", Web.Text(New Web().Client.PostAsync(Web.BaseUrl & "/AS2Receiver.aspx?MDNResponse&FileID=" & CStr(fileID), New StringContent(handIn)).Result))
    Dim response As HttpResponseMessage = waiting.Result
    Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    Assert.Equal(mdn, Web.Text(response))
    Assert.Equal(name, response.Headers.GetValues("AS2-To").Single())
    Assert.Equal("multipart/report; report-type=disposition-notification; boundary=""=_b7""", response.Content.Headers.GetValues("Content-Type").Single())
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='File.Upload' AND FileID=@p0 AND Error=0", CStr(fileID))))
    ' Handed in again, it is no longer pending.
    Assert.Contains("FileID " & CStr(fileID) & " not pending", Web.Text(New Web().Client.PostAsync(Web.BaseUrl & "/AS2Receiver.aspx?MDNResponse&FileID=" & CStr(fileID), New StringContent(handIn)).Result))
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
    Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
    Assert.Equal("500 User Error: Probably not a valid AS2 post", Web.Text(response))
    Assert.Equal("500 User Error: Not a valid OrgID", Web.Text(AS2Post(Partner(), "EDI", query:="?OrgID=99999").Result))
  End Sub

End Class
