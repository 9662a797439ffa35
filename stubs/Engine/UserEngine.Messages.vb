' STAND-IN (part of the user engine stand-in, see UserEngine.vb): the userEngine members behind
' machine.aspx's message transactions: message settings (users' Msg*
' columns), users by address, the users a package may go to.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class UserEngine

    Private Shared ReadOnly MsgSettingColumns As String() = {"MsgEmailFormat", "MsgReceivesNotification", "MsgDefaultExpiration", "MsgDefaultDownloadLimit"}

    ''' <summary>The caller's message settings as &lt;MsgSettings&gt;.</summary>
    Public Function UserGetMsgSettingsXML() As String
      Dim rows As DataTable = Wrap.Query("SELECT " & String.Join(", ", MsgSettingColumns) & " FROM users WHERE Username=@p0", siGlobs.objUser.Username)
      Return SILUtility.MakeTag("MsgSettings", RowsXml(rows, "Settings").Replace("<Settings>", "").Replace("</Settings>", ""))
    End Function

    ''' <summary>Sets the caller's e-mail format, whether he is notified, his default expiration (days) and download limit; all numbers.</summary>
    Public Sub UserSetMsgSettings(emailFormat As String, receivesNotification As String, defaultExpiration As String, defaultDownloadLimit As String)
      Dim values As String() = {emailFormat, receivesNotification, defaultExpiration, defaultDownloadLimit}
      Dim numbers As New List(Of Object)
      For Each value As String In values
        Dim n As Integer
        If Not Integer.TryParse(value, n) OrElse n < 0 Then
          Fail(2850, "'" & value & "' is not a message setting.")
          Return
        End If
        numbers.Add(n)
      Next
      numbers.Add(siGlobs.objUser.Username)
      Wrap.Execute("UPDATE users SET MsgEmailFormat=@p0, MsgReceivesNotification=@p1, MsgDefaultExpiration=@p2, MsgDefaultDownloadLimit=@p3 WHERE Username=@p4", numbers.ToArray())
    End Sub

    ''' <summary>The users of the organisation with the address: user name to full name.</summary>
    Public Function UserGetListOfUsersWithEmailAddress(email As String, instID As Integer, b1 As Boolean, b2 As Boolean) As SILDictionary(Of String, String)
      Dim result As New SILDictionary(Of String, String)
      For Each row As DataRow In Wrap.Query("SELECT Username, RealName FROM users WHERE InstID=@p0 AND Email=@p1 AND Deleted=0 ORDER BY Username", instID, If(email, "")).Rows
        result(CStr(row(0))) = CStr(row(1))
      Next
      Return result
    End Function

    ''' <summary>
    ''' The users and groups a package of the owner (the caller when empty) may go to, as
    ''' &lt;Users&gt;&lt;User&gt; (Type, Name, Username, RealName, Email): with wholeOrg those of the
    ''' organisation, else the owner's address book.
    ''' </summary>
    Public Function MsgUserListXML(owner As String, wholeOrg As Boolean, s As String) As String
      If String.IsNullOrEmpty(owner) Then owner = siGlobs.objUser.Username
      Dim sql As String
      If wholeOrg Then
        sql = "SELECT 'user' AS Type, LoginName AS Name, Username, RealName, Email FROM users WHERE InstID=@p0 AND Deleted=0 " &
              "UNION ALL SELECT 'group', Name, '', Description, '' FROM usergroups WHERE InstID=@p0"
      Else
        sql = "SELECT 'user' AS Type, u.LoginName AS Name, u.Username, u.RealName, u.Email FROM addressbook a JOIN users u ON u.Username=a.Entry WHERE a.OwnerType='user' AND a.Owner=@p1 AND a.EntryType='user' AND u.Deleted=0 " &
              "UNION ALL SELECT 'group', g.Name, '', g.Description, '' FROM addressbook a JOIN usergroups g ON g.Name=a.Entry AND g.InstID=@p0 WHERE a.OwnerType='user' AND a.Owner=@p1 AND a.EntryType='group'"
      End If
      Return SILUtility.MakeTag("Users", RowsXml(Wrap.Query(sql & " ORDER BY Name", siGlobs.objUser.InstID, owner), "User"))
    End Function

  End Class

End Namespace
