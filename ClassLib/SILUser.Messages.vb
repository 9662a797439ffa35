Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUser

    ''' <summary>
    ''' Keeps the address and message settings of the user a package is sent as in the session
    ''' (SendAsUserEmail, SendAsUserReceivesNotification, SendAsUserEmailFormat,
    ''' SendAsUserDefaultCustomMsgExpiration, SendAsUserDefaultCustomDownloadLimit; 0 is the
    ''' organisation's default).
    ''' </summary>
    Public Sub SetSendAsUserInfoIfNec(username As String)
      Dim row As SILDictionary(Of String, String) = Nothing
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT Email, MsgReceivesNotification, MsgEmailFormat, MsgDefaultExpiration, MsgDefaultDownloadLimit FROM users WHERE Username=@p0", If(username, ""))
      If rows.Rows.Count > 0 Then row = SILDBWrap.RowToDictionary(rows.Rows(0))
      siGlobs.objSession.SetValue("SendAsUserEmail", If(row Is Nothing, "", row("Email")))
      siGlobs.objSession.SetValue("SendAsUserReceivesNotification", If(row Is Nothing, "0", row("MsgReceivesNotification")))
      siGlobs.objSession.SetValue("SendAsUserEmailFormat", If(row Is Nothing, "0", row("MsgEmailFormat")))
      siGlobs.objSession.SetValue("SendAsUserDefaultCustomMsgExpiration", If(row Is Nothing, "0", row("MsgDefaultExpiration")))
      siGlobs.objSession.SetValue("SendAsUserDefaultCustomDownloadLimit", If(row Is Nothing, "0", row("MsgDefaultDownloadLimit")))
    End Sub

  End Class

End Namespace
