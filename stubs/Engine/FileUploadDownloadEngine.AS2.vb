' STAND-IN for the product's back-end engine: the AS2 receipts (MDN) of its upload engine. Once an
' AS2 message's upload ends (FileEndUploadGood on a file of an AS2 folder) and the message asks for
' a receipt (Disposition-Notification-To), it builds a plain unsigned one from the stored message
' and its headers and, on a thread of its own, hands it in to the web tier
' (AS2Receiver.aspx?MDNResponse&FileID=<ID>, at the organisation's BaseURL, else at the address the
' message came to), or posts it to the message's Receipt-Delivery-Option URL.
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports ValvoVex.DMZ.Application.Contracts.FileSystem

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FileUploadDownloadEngine

    Private Sub SendAS2Receipt(file As SILFile)
      ' The web tier stores the request's headers, an empty line and the body.
      Dim bytes As Byte() = StoredBytes(New DataFilePath(file.InstID, file.FolderID, CStr(file.ID)))
      Dim message As String = FileEngine.ByteChars.GetString(bytes)
      Dim bodyAt As Integer = message.IndexOf(vbCrLf & vbCrLf) + 4
      Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each line As String In message.Substring(0, Math.Max(bodyAt - 4, 0)).Split({vbCrLf}, StringSplitOptions.None)
        If line.IndexOf(":"c) > 0 Then headers(line.Substring(0, line.IndexOf(":"c)).Trim()) = line.Substring(line.IndexOf(":"c) + 1).Trim()
      Next
      Dim header As Func(Of String, String) = Function(name) If(headers.ContainsKey(name), headers(name), "")
      If header("Disposition-Notification-To") = "" Then Return

      ' A MIC over the received content with the first algorithm of signed-receipt-micalg known here.
      Dim mic As String = ""
      Dim options As String = header("Disposition-Notification-Options")
      Dim micalg As Integer = options.IndexOf("signed-receipt-micalg", StringComparison.OrdinalIgnoreCase)
      If micalg >= 0 Then
        For Each algorithm As String In options.Substring(options.IndexOf("="c, micalg) + 1).Split(";"c)(0).Split(","c).Skip(1).Select(Function(a) a.Trim())
          Using hash As HashAlgorithm = HashAlgorithm.Create(algorithm.Replace("-", "").ToUpperInvariant())
            If hash IsNot Nothing Then
              mic = "Received-Content-MIC: " & Convert.ToBase64String(hash.ComputeHash(bytes, bodyAt, message.Length - bodyAt)) & ", " & algorithm & vbCrLf
              Exit For
            End If
          End Using
        Next
      End If
      Dim boundary As String = "----=_MDN_" & Guid.NewGuid().ToString("N")
      Dim mdn As String = vbCrLf & "--" & boundary & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf &
        "The AS2 message " & header("Message-ID") & " has been received and stored." & vbCrLf & vbCrLf &
        "--" & boundary & vbCrLf & "Content-Type: message/disposition-notification" & vbCrLf & vbCrLf &
        "Reporting-UA: ValvoVex DMZ" & vbCrLf & "Original-Recipient: rfc822; " & header("AS2-To") & vbCrLf & "Final-Recipient: rfc822; " & header("AS2-To") & vbCrLf &
        "Original-Message-ID: " & header("Message-ID") & vbCrLf & mic & "Disposition: automatic-action/MDN-sent-automatically; processed" & vbCrLf & vbCrLf &
        "--" & boundary & "--" & vbCrLf
      Dim receiptHeaders As String() = {"AS2-From: " & header("AS2-To"), "AS2-To: " & header("AS2-From"), "AS2-Version: 1.1", "Mime-Version: 1.0",
        "Message-ID: <" & Guid.NewGuid().ToString("N") & "@dmz>", "Subject: Message Disposition Notification",
        "Content-Type: multipart/report; report-type=disposition-notification; boundary=""" & boundary & """"}

      Dim url As String = header("Receipt-Delivery-Option")
      Dim asynchronous As Boolean = url <> ""
      Dim body As Byte() = FileEngine.ByteChars.GetBytes(mdn)
      If Not asynchronous Then
        Dim baseURL As String = CStr(Wrap.Scalar("SELECT BaseURL FROM institutions WHERE ID=@p0", file.InstID))
        If baseURL = "" Then baseURL = siGlobs.MyRequest.Url.GetLeftPart(UriPartial.Authority) & siGlobs.MyRequest.ApplicationPath
        url = baseURL.TrimEnd("/"c) & "/AS2Receiver.aspx?MDNResponse&FileID=" & file.ID
        body = Text.Encoding.UTF8.GetBytes("<Receipt><MDN>" & SecurityElement.Escape(mdn.Replace(vbCrLf, vbLf)) & "</MDN><ReceiptHeaders>" & SecurityElement.Escape(String.Join(vbLf, receiptHeaders)) & "</ReceiptHeaders></Receipt>")
      End If
      Dim debug As SILDebug = siGlobs.objDebug
      Dim send As New Threading.Thread(
        Sub()
          Try
            Using client As New WebClient()
              If asynchronous Then
                For Each line As String In receiptHeaders
                  client.Headers.Add(line)
                Next
              End If
              debug.Log(50, "AS2 receipt for file " & file.ID & " sent to " & url & ": " & Text.Encoding.UTF8.GetString(client.UploadData(url, "POST", body)))
            End Using
          Catch ex As Exception
            debug.Log(20, "AS2 receipt for file " & file.ID & " not sent to " & url & ": " & ex.Message)
          End Try
        End Sub) With {.IsBackground = True}
      send.Start()
    End Sub

  End Class

End Namespace
