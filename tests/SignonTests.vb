Imports Xunit

Public Class SignonTests

  ''' <summary>A user of the default organisation with this password; answers the login name.</summary>
  Friend Shared Function MakeUser(password As String, Optional extraSql As String = "") As String
    Dim name As String = "so" & Guid.NewGuid().ToString("N").Substring(0, 10)
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Salt, Password) " &
            "VALUES (CONCAT('1-', @p0), @p0, 1, 10, CONCAT('Real ', @p0), 'pepper', LOWER(SHA2(CONCAT('pepper', @p1), 256)))", name, password)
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
  End Sub

  <Fact>
  Public Sub WrongPasswordShowsTheErrorAndWritesAnAuditRow()
    Dim name As String = MakeUser("right")
    Dim body As String = SignOn(New Web(), name, "wrong")
    Assert.Contains("Invalid username or password.", body)
    Assert.Contains("<form id=""signon""", body)
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.SignOn' AND Username=@p0 AND Error=2025", name)))
  End Sub

  <Fact>
  Public Sub RightPasswordSignsOnAndTheSessionKeepsTheUser()
    Dim name As String = MakeUser("right")
    Dim web As New Web()
    Assert.Contains("<span id=""loginname"">" & name & "</span>", SignOn(web, name, "right"))
    Assert.Contains("<span id=""realname"">Real " & name & "</span>", Web.Text(web.Get("/human.aspx")))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", "1-" & name)))
  End Sub

  <Fact>
  Public Sub SignOffEndsTheSession()
    Dim name As String = MakeUser("right")
    Dim web As New Web()
    SignOn(web, name, "right")
    Dim body As String = Web.Text(web.Get("/human.aspx?Transaction=signoff"))
    Assert.Contains("You have signed off.", body)
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", "1-" & name)))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.SignOff' AND Username=@p0", "1-" & name)))
    body = Web.Text(web.Get("/human.aspx"))
    Assert.Contains("<form id=""signon""", body)
    Assert.DoesNotContain("You have signed off.", body)
  End Sub

  <Fact>
  Public Sub ADisabledOrAddressBoundAccountIsRefusedEvenWithTheRightPassword()
    Dim disabled As String = MakeUser("right", "UPDATE users SET Status='disabled' WHERE Username=@p0")
    Assert.Contains("Your account is disabled.", SignOn(New Web(), disabled, "right"))
    Dim bound As String = MakeUser("right", "UPDATE users SET AllowedIPs='10.9.8.7' WHERE Username=@p0")
    Dim body As String = SignOn(New Web(), bound, "right")
    Assert.Contains("is not allowed for this account.", body)
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Username=@p0 AND Error=2977", bound)))
  End Sub

End Class
