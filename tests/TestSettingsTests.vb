Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>slapd and freeradius on free loopback ports, set up by tests/authservers.sh with fresh passwords.</summary>
Public Class AuthServers
  Implements IDisposable

  ''' <summary>
  ''' Each fixture gets its own temp folder. Dispose kills the processes named by the .pid files in
  ''' it, then deletes it.
  ''' </summary>
  Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "dmz-auth-" & Guid.NewGuid().ToString("N"))
  ''' <summary>
  ''' Fields are set in declaration order before the constructor body runs, so the ports and
  ''' passwords exist when the script starts.
  ''' </summary>
  Public ReadOnly LdapPort As Integer = FreePort()
  Public ReadOnly RadiusPort As Integer = FreePort()
  Public ReadOnly AdminPassword As String = Guid.NewGuid().ToString("N")
  Public ReadOnly UserPassword As String = Guid.NewGuid().ToString("N")
  Public ReadOnly Secret As String = Guid.NewGuid().ToString("N")

  Public Sub New()
    ' The folder, both ports, the two passwords and the secret go to the script as space-separated
    ' arguments, in that order.
    Dim p As Process = Process.Start(New ProcessStartInfo("bash", String.Join(" ", IO.Path.Combine(Web.Root, "tests", "authservers.sh"), Dir, LdapPort, RadiusPort, AdminPassword, UserPassword, Secret)) With {.UseShellExecute = False})
    p.WaitForExit()
    ' A non-zero exit code fails the fixture, so every test of the class fails instead of running
    ' against servers that did not start.
    If p.ExitCode <> 0 Then Throw New Exception("authservers.sh failed")
  End Sub

  Public ReadOnly Property LdapPath As String
    Get
      Return "ldap://127.0.0.1:" & LdapPort & "/dc=dmz,dc=test"
    End Get
  End Property

  Private Shared Function FreePort() As Integer
    ' Port 0 lets the system pick a free loopback port. The listener is stopped at once so that
    ' the script's server can bind that port.
    Dim l As New TcpListener(IPAddress.Loopback, 0)
    l.Start()
    Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
    l.Stop()
    Return port
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    For Each pidFile As String In IO.Directory.GetFiles(Dir, "*.pid")
      Try
        ' GetProcessById throws ArgumentException for a process that has already exited. That
        ' exception is ignored, so the remaining servers are still killed.
        Process.GetProcessById(CInt(IO.File.ReadAllText(pidFile).Trim())).Kill()
      Catch ex As ArgumentException
      End Try
    Next
    ' Half a second lets the killed servers exit before their folder is deleted with everything in
    ' it.
    Threading.Thread.Sleep(500)
    IO.Directory.Delete(Dir, True)
  End Sub
End Class

''' <summary>
''' xUnit makes one AuthServers for the whole class, passes it to each test's constructor and
''' disposes it after the last test.
''' </summary>
Public Class TestSettingsTests
  Implements IClassFixture(Of AuthServers)

  Private ReadOnly S As AuthServers

  Public Sub New(servers As AuthServers)
    S = servers
  End Sub

  ''' <summary>A signed-on user of the default organisation (30 = organisation administrator) and the session's CSRF token.</summary>
  Friend Shared Function SignOn(permission As Integer, ByRef token As String) As Web
    Dim name As String = SignonTests.MakeUser("pw", "UPDATE users SET Permission=" & permission & " WHERE Username=@p0")
    Dim web As New Web()
    Dim body As String = Web.Text(web.Post("/human.aspx", "Transaction", "signon", "LoginName", name, "Password", "pw"))
    ' The token is the content attribute of the element with name="csrftoken" on the signed-on
    ' page; an empty match fails the test at once.
    token = Text.RegularExpressions.Regex.Match(body, "name=""csrftoken"" content=""([^""]*)""").Groups(1).Value
    Assert.NotEqual("", token)
    Return web
  End Function

  Private Shared Function Run(ParamArray fields As String()) As String
    Dim token As String = ""
    Dim web As Web = SignOn(30, token)
    ' Each call signs on a new permission-30 user. Fields go in name-value pairs with the token
    ' added as the last pair, and the body is HTML-decoded so assertions can use plain quotes.
    Return WebUtility.HtmlDecode(Web.Text(web.Post("/testsettings.aspx", fields.Concat({"csrftoken", token}).ToArray())))
  End Function

  ''' <summary>An authentication source of the default organisation whose primary password and secret are kept encrypted with the organisation's key.</summary>
  Private Shared Function StoredSource(password As String, secret As String) As String
    Dim id As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ' The values are encrypted in SQL with organisation 1's DBFieldKey and stored as base64, so
    ' the key never reaches the test.
    Web.Sql("INSERT INTO authsources (ID, InstID, PrimaryAdminPassword, PrimarySecret) SELECT @p0, ID, TO_BASE64(AES_ENCRYPT(@p1, DBFieldKey)), TO_BASE64(AES_ENCRYPT(@p2, DBFieldKey)) FROM institutions WHERE ID=1", id, password, secret)
    Return id
  End Function

  <Fact>
  Public Sub SimpleLdapBindSucceedsForTheRightPasswordAndFailsForAWrongOne()
    ' LoginName is put in for [username] in the Arg03 template, which gives the DN asserted below.
    Dim fields As String() = {"Transaction", "testextauth", "Arg01", "simpleldap_connect", "Arg02", S.LdapPath, "Arg03", "uid=[username],dc=dmz,dc=test", "LoginName", "alice"}
    ' The password comes last, so the same fields serve both the right and the wrong password.
    Dim body As String = Run(fields.Concat({"Arg04", S.UserPassword}).ToArray())
    Assert.Contains("LDAP Connection Test Results", body)
    Assert.Contains("Test Successful", body)
    Assert.Contains("Bound as 'uid=alice,dc=dmz,dc=test'", body)
    body = Run(fields.Concat({"Arg04", "wrong"}).ToArray())
    Assert.Contains("Connection successful, but unable to authenticate user", body)
    Assert.Contains("Invalid Credentials (49)", body)
  End Sub

  <Fact>
  Public Sub AdvancedLdapConnectBindsWithTheStoredAdminPassword()
    Dim source As String = StoredSource(S.AdminPassword, "")
    ' Arg04 is only a mask. Arg05 names the source and Arg06 asks for primary, and the bind then
    ' succeeds, so the password used is the stored primary one.
    Dim body As String = Run("Transaction", "testextauth", "Arg01", "advldap_connect", "Arg02", S.LdapPath, "Arg03", "cn=admin,dc=dmz,dc=test", "Arg04", "XXXXXXXXXX", "Arg05", source, "Arg06", "primary", "Arg08", "uid")
    Assert.Contains("Method</b>=Lookup + Authentication", body)
    Assert.Contains("Test Successful", body)
    Assert.Contains("Read base 'dc=dmz,dc=test'", body)
    ' The backup password of the same source is empty: the bind is refused.
    body = Run("Transaction", "testextauth", "Arg01", "advldap_connect", "Arg02", S.LdapPath, "Arg03", "cn=admin,dc=dmz,dc=test", "Arg04", "XXXXXXXXXX", "Arg05", source, "Arg06", "backup", "Arg08", "uid")
    Assert.Contains("Test Failed: ", body)
  End Sub

  <Fact>
  Public Sub AdvancedLdapSearchListsTheUsersFoundAndDerivesTheLogin()
    ' The bind uses the admin DN and password directly. Arg08 names the attribute the username is
    ' read from, and Arg11 is the login template filled from each entry.
    Dim body As String = Run("Transaction", "testextauth", "Arg01", "advldap_search", "Arg02", S.LdapPath, "Arg03", "cn=admin,dc=dmz,dc=test", "Arg04", S.AdminPassword,
                             "Arg07", "inetOrgPerson", "Arg08", "uid", "Arg11", "[mail]")
    Assert.Contains("LDAP Search Test Results", body)
    Assert.Contains("Found username 'alice'", body)
    Assert.Contains("Derived login string 'alice@dmz.test'", body)
    Assert.Contains("Found 'uid=bob,dc=dmz,dc=test'", body)
    Assert.Contains("2 entries found", body)
    ' A template naming an attribute that the entries lack still leaves the search successful,
    ' only without a login string.
    body = Run("Transaction", "testextauth", "Arg01", "advldap_search", "Arg02", S.LdapPath, "Arg03", "cn=admin,dc=dmz,dc=test", "Arg04", S.AdminPassword,
               "Arg07", "inetOrgPerson", "Arg08", "uid", "Arg11", "[nosuchfield]")
    Assert.Contains("Test Successful but unable to derive login string from User Login Template", body)
  End Sub

  <Fact>
  Public Sub RadiusTestReportsAcceptWithTheStoredSecretAndReject()
    Dim source As String = StoredSource("", S.Secret)
    ' Arg09 carries the port and Arg10 a mask; the shared secret comes from the stored source's
    ' primary secret.
    Dim fields As String() = {"Transaction", "testextauth", "Arg01", "simpleradius_connect", "Arg02", "127.0.0.1", "Arg09", CStr(S.RadiusPort), "Arg10", "XXXXXXXXXX", "Arg05", source, "Arg06", "primary", "LoginName", "alice"}
    Dim body As String = Run(fields.Concat({"Arg04", S.UserPassword}).ToArray())
    Assert.Contains("RADIUS Connection Test Results", body)
    Assert.Contains("Port</b>=" & S.RadiusPort, body)
    Assert.Contains("Test Successful", body)
    Assert.Contains("Connection successful, but authentication failed", Run(fields.Concat({"Arg04", "wrong"}).ToArray()))
  End Sub

  <Fact>
  Public Sub AnEmptyRadiusServerOrAMalformedLdapPathIsReportedAsTestFailed()
    Dim body As String = Run("Transaction", "testextauth", "Arg01", "simpleradius_connect", "Arg02", "", "Arg04", "pw", "LoginName", "alice")
    Assert.Contains("RADIUS Connection Test Results", body)
    Assert.Contains("Test Failed: No RADIUS server given", body)
    ' A space in the host and a non-numeric port make the path unusable, and the page quotes it
    ' back.
    body = Run("Transaction", "testextauth", "Arg01", "advldap_search", "Arg02", "ldap://bad host:x/dc=dmz,dc=test", "Arg03", "cn=admin,dc=dmz,dc=test", "Arg04", "pw", "Arg08", "uid")
    Assert.Contains("LDAP Search Test Results", body)
    Assert.Contains("Test Failed: Bad server path 'ldap://bad host:x/dc=dmz,dc=test'", body)
  End Sub

  <Fact>
  Public Sub SyslogMessageArrivesWithTheChosenFacility()
    Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
      ' Ten seconds bounds the wait in Receive, which then throws instead of hanging the test run.
      listener.Client.ReceiveTimeout = 10000
      Dim port As Integer = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
      Dim body As String = Run("Transaction", "testsyslog", "Arg01", "syslog_connect", "Arg02", "127.0.0.1", "Arg03", CStr(port), "Arg04", "16")
      Assert.Contains("A test message has been sent to the Syslog host '127.0.0.1'.", body)
      Dim from As New IPEndPoint(IPAddress.Any, 0)
      Dim line As String = Text.Encoding.UTF8.GetString(listener.Receive(from))
      ' Facility 16 (local0) and severity 6 (info): priority 134.
      Assert.StartsWith("<134>", line)
      Assert.Contains("ValvoVexDMZ_11.2.3.140: This is a test message sent by ValvoVex Transfer", line)
      Assert.Contains("Facility='Local0 (16)'", line)
    End Using
  End Sub

  <Fact>
  Public Sub AWrongTokenANonAdminAndNoSessionAreRefusedBeforeAnyTest()
    Dim fields As String() = {"Transaction", "testextauth", "Arg01", "simpleldap_connect", "Arg02", S.LdapPath, "Arg03", "uid=[username],dc=dmz,dc=test", "Arg04", S.UserPassword, "LoginName", "alice"}
    Dim token As String = ""
    ' An "x" before the real token makes it wrong, so the page stops with 2050 before any LDAP
    ' test runs.
    Dim body As String = Web.Text(SignOn(30, token).Post("/testsettings.aspx", fields.Concat({"csrftoken", "x" & token}).ToArray()))
    Assert.Contains("Error Encountered Before Test", body)
    Assert.Contains("Error Code: 2050", body)
    Assert.DoesNotContain("LDAP Connection Test Results", body)
    ' A valid token for a permission-10 user gets 2020 instead; SignOn refreshes the token for
    ' this user.
    body = Web.Text(SignOn(10, token).Post("/testsettings.aspx", fields.Concat({"csrftoken", token}).ToArray()))
    Assert.Contains("Error Code: 2020", body)
    ' With no session and no token the answer is 2050 again, and no test result appears.
    body = Web.Text(New Web().Post("/testsettings.aspx", fields))
    Assert.Contains("Error Code: 2050", body)
    Assert.DoesNotContain("Test Successful", body)
  End Sub

End Class
