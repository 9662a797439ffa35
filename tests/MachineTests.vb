Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports ValvoVex.DMZ.WebApp
Imports Xunit

''' <summary>
''' machine.aspx / machinecc.aspx, the client programs' interface. Transactions behind the licence
''' check answer 3400 here, so the checks they rest on are called on SILMachine in this process,
''' after MachineMain has set up the request.
''' </summary>
Public Class MachineTests

  ''' <summary>
  ''' Tests the client-program interface two ways. Over HTTP, Ask GETs machine.aspx or
  ''' machinecc.aspx with a query and parses the siLockResponse XML. In this process, Machine builds
  ''' an HttpContext on the Request worker, runs SILMachine.MachineMain and returns the machine, so
  ''' methods behind the licence refusal can be called directly. MakeOrg and MakeUser seed rows
  ''' through Web.Sql, with names made unique by Uid so that tests can share one database. A test
  ''' reuses one Web where it relies on the session surviving between calls; a fresh Web stands for
  ''' a client with no session.
  ''' </summary>
  Private Shared Function Ask(web As Web, query As String, Optional page As String = "/machine.aspx") As XmlDocument
    Dim doc As New XmlDocument()
    doc.LoadXml(Web.Text(web.Get(page & "?" & query)))
    Return doc
  End Function

  Private Shared Function Code(doc As XmlDocument) As String
    ' Every answer checked here carries its code at /siLockResponse/ErrorCode. If that node is
    ' missing, SelectSingleNode gives Nothing and InnerText throws, so a reply in another shape
    ' fails the test rather than passing.
    Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
  End Function

  Private Shared Function Uid() As String
    ' The "N" format is 32 hex digits with no hyphens, and the first 10 are kept, so a result
    ' looks like "3f9c0a1b7d". Callers prefix it to get unique login names, hosts and codes.
    Return Guid.NewGuid().ToString("N").Substring(0, 10)
  End Function

  ''' <summary>A new organisation with the given column values (name=value, ...); answers its ID.</summary>
  Private Shared Function MakeOrg(Optional setSql As String = "") As Integer
    ' The scalar returned by the second statement is LAST_INSERT_ID(), the ID of the row just
    ' inserted, which is why CInt can take it as the organisation's ID.
    Dim id As Integer = CInt(Web.Sql("INSERT INTO institutions (Name) VALUES (@p0); SELECT LAST_INSERT_ID()", "Org " & Uid()))
    ' Columns are set in a second statement so the insert keeps only Name. The text is pasted into
    ' the SQL as is, so callers must quote string values themselves, as in "Hostname='h.example'".
    If setSql <> "" Then Web.Sql("UPDATE institutions SET " & setSql & " WHERE ID=@p0", id)
    Return id
  End Function

  ''' <summary>A user of the organisation with password "pw" and the given column values; answers the login name.</summary>
  Private Shared Function MakeUser(Optional setSql As String = "", Optional org As Integer = 1) As String
    Dim name As String = "mt" & Uid()
    ' Username is "<org>-<login>", for example "1-mtab12cd34ef". The stored password is the
    ' lower-case hex SHA-256 of the salt followed by the password, here of "saltpw". This is why
    ' signing on with "pw" succeeds in the tests below.
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Salt, Password) VALUES (CONCAT(@p1, '-', @p0), @p0, @p1, 10, @p0, 'salt', LOWER(SHA2('saltpw', 256)))", name, org)
    ' The row is matched on LoginName and InstID together, because the same login name could exist
    ' in another organisation.
    If setSql <> "" Then Web.Sql("UPDATE users SET " & setSql & " WHERE LoginName=@p0 AND InstID=@p1", name, org)
    Return name
  End Function

  <Fact>
  Public Sub WakeupAnswersWithTheDSN()
    Dim doc As XmlDocument = Ask(New Web(), "Transaction=wakeup")
    Assert.Equal("0", Code(doc))
    ' Besides the success code, the description names the database the server reports it woke up
    ' against.
    Assert.Equal("Woke up OK.  DSN=MariaDB", doc.SelectSingleNode("//ErrorDescription").InnerText)
  End Sub

  <Fact>
  Public Sub PreSignonTransactionsAnswerFromTheOrganisationsRow()
    Dim host As String = "h" & Uid() & ".example"
    Dim org As Integer = MakeOrg("Hostname='" & host & "', SecBanner='Authorised use only', MOTD='Hello'")
    ' The organisation is looked up by ID in Arg01 here and by hostname in Arg02 below, and both
    ' must lead to the same row.
    Dim byID As XmlDocument = Ask(New Web(), "Transaction=sitegetorginfo&Arg01=" & org)
    Assert.Equal(CStr(org), byID.SelectSingleNode("//Payload/Org/ID").InnerText)
    Assert.Equal("Hello", byID.SelectSingleNode("//Payload/Org/MOTD").InnerText)
    Assert.Equal(CStr(org), Ask(New Web(), "Transaction=sitegetorginfo&Arg02=" & host).SelectSingleNode("//Payload/Org/ID").InnerText)
    Assert.Equal("Authorised use only", Ask(New Web(), "Transaction=sitegetsecbanner&Arg01=" & org).SelectSingleNode("//Payload").InnerText)
    ' Two identity providers are inserted, one enabled and one disabled. The count check below
    ' then shows that only enabled ones are listed before sign-on.
    Web.Sql("INSERT INTO samlentities (InstID, EntityType, EntityID, Name, Enabled) VALUES (@p0, 1, 'urn:idp', 'Corp IdP', 1), (@p0, 1, 'urn:old', 'Old IdP', 0)", org)
    Dim saml As XmlDocument = Ask(New Web(), "Transaction=instgetsamlsignoninfo&Arg01=" & org)
    Assert.Equal("0", Code(saml))
    Assert.Equal("Corp IdP", saml.SelectSingleNode("//Payload/SAMLEntities/IdP/Name").InnerText)
    Assert.Equal(1, saml.SelectNodes("//Payload/SAMLEntities/IdP").Count)
    ' An organisation ID that is not a number is an exception, answered 100.
    Assert.Equal("100", Code(Ask(New Web(), "Transaction=instgetsamlsignoninfo&Arg01=x")))
  End Sub

  <Fact>
  Public Sub PassChangeRequestAnswers0AndIsKeptWhereTheOrganisationTakesThem()
    Dim taking As Integer = MakeOrg("AllowPassChangeRequests=1")
    Dim user As String = MakeUser(org:=taking)
    ' The request names the organisation with OrgID and the user with LoginName, and the note
    ' comes in Arg01.
    Assert.Equal("0", Code(Ask(New Web(), "Transaction=passchangerequest&OrgID=" & taking & "&LoginName=" & user & "&Arg01=forgot")))
    ' Requests are stored under the full "<org>-<login>" username, not the login name alone.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM passchangerequests WHERE Username=@p0 AND Note='forgot'", taking & "-" & user)))
    Dim other As String = MakeUser()
    ' Organisation 1 is not set to take requests, yet the answer is still 0. The count below shows
    ' nothing was stored.
    Assert.Equal("0", Code(Ask(New Web(), "Transaction=passchangerequest&OrgID=1&LoginName=" & other & "&Arg01=forgot")))
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM passchangerequests WHERE Username=@p0", "1-" & other)))
  End Sub

  <Fact>
  Public Sub AWrongPasswordAnswers2025AndIsAudited()
    Dim user As String = MakeUser()
    Assert.Equal("2025", Code(Ask(New Web(), "Transaction=signon&LoginName=" & user & "&Password=wrong")))
    ' The failed sign-on is audited under the bare login name, because no user was signed on to
    ' give the "<org>-<login>" form.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.SignOn' AND Username=@p0 AND Error=2025", user)))
  End Sub

  <Fact>
  Public Sub TheRightPasswordKeepsTheUserInTheSessionBehindTheLicenceRefusal()
    Dim user As String = MakeUser()
    Dim web As New Web()
    Dim doc As XmlDocument = Ask(web, "Transaction=signon&LoginName=" & user & "&Password=pw")
    ' A correct password passes every check up to the licence and is then refused with 3400. The
    ' session row asserted next shows the sign-on itself was recorded.
    Assert.Equal("3400", Code(doc))
    Assert.StartsWith("This client is not licensed", doc.SelectSingleNode("//ErrorDescription").InnerText)
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", "1-" & user)))
    ' The next call carries no password: the session's user is taken up again.
    Assert.Equal("3400", Code(Ask(web, "Transaction=folderlist")))
    ' A new Web carries no session, so with neither a session user nor a password the same
    ' transaction fails as a bad sign-on.
    Assert.Equal("2025", Code(Ask(New Web(), "Transaction=folderlist")))
  End Sub

  <Fact>
  Public Sub AUserWhoMustChangeThePasswordGets2020()
    Dim user As String = MakeUser("MustChangePassword=1")
    Dim web As New Web()
    Assert.Equal("3400", Code(Ask(web, "Transaction=signon&LoginName=" & user & "&Password=pw")))
    ' The sign-on reply is the licence refusal, and the must-change state only shows on the next
    ' call from the same session.
    Assert.Equal("2020", Code(Ask(web, "Transaction=folderlist")))
  End Sub

  <Fact>
  Public Sub AGuestSignsOnWithTheAccessCodeOrTheAddressAndPackage()
    Dim access As String = "MT" & Uid()
    ' The package row exists only so the guest access row has a PkgID to point at. The second
    ' sign-on below names it in Arg06.
    Dim pkg As Integer = CInt(Web.Sql("INSERT INTO packages (InstID, Sender, Subject, Body) VALUES (1, '1-sender', 'Hi', 'Hello'); SELECT LAST_INSERT_ID()"))
    ' The guest's address is built from the access code, so each run gets a distinct "Guest:"
    ' username in the log.
    Dim email As String = access.ToLower() & "@guest.example"
    ' The validation code is the SHA-256 of the access code followed by the password, so "gpw" is
    ' the guest's password for both sign-on paths.
    Web.Sql("INSERT INTO guestfileaccess (AccessCode, ValidationCode, InstID, PkgID, EmailAddr) VALUES (@p0, LOWER(SHA2(CONCAT(@p0, 'gpw'), 256)), 1, @p1, @p2)", access, pkg, email)
    Assert.Equal("3400", Code(Ask(New Web(), "Transaction=guestsignon&Arg01=" & access & "&Arg02=gpw")))
    ' The second path is an ordinary signon whose LoginName is the guest's address, with the
    ' package ID in Arg06.
    Assert.Equal("3400", Code(Ask(New Web(), "Transaction=signon&LoginName=" & email & "&Arg06=" & pkg & "&Password=gpw")))
    ' Both successful guest sign-ons, by access code and by address, are logged under
    ' "Guest:<address>", which gives the count of 2.
    Assert.Equal(2L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.GuestAccess' AND Username=@p0 AND Error=0", "Guest:" & email)))
    Assert.Equal("2025", Code(Ask(New Web(), "Transaction=guestsignon&Arg01=" & access & "&Arg02=bad")))
    ' An unknown access code gets the same 2025 as a wrong password.
    Assert.Equal("2025", Code(Ask(New Web(), "Transaction=guestsignon&Arg01=nosuchcode&Arg02=gpw")))
  End Sub

  <Fact>
  Public Sub APasswordChangeCodeSignsOnOnceAndTheNewPasswordIsThenDue()
    Dim user As String = MakeUser()
    Dim pcc As String = Uid()
    ' The confirmation is keyed by the code and names the user in its "<org>-<login>" form.
    Web.Sql("INSERT INTO passchangeconfirmations (Code, Username, InstID) VALUES (@p0, @p1, 1)", pcc, "1-" & user)
    Dim client As New Web()
    Assert.Equal("3400", Code(Ask(client, "Transaction=signon&PasswordChangeCode=" & pcc)))
    ' Signing on with the code marks the user as having to change the password. The same session's
    ' next call then answers 2020.
    Assert.Equal(1L, CLng(Web.Sql("SELECT MustChangePassword FROM users WHERE Username=@p0", "1-" & user)))
    Assert.Equal("2020", Code(Ask(client, "Transaction=folderlist")))
    ' The code works once: a second sign-on with it, from a fresh client, is refused.
    Assert.Equal("2025", Code(Ask(New Web(), "Transaction=signon&PasswordChangeCode=" & pcc)))
    ' A SAML assertion that cannot be read is refused as such.
    Assert.Equal("2850", Code(Ask(New Web(), "Transaction=samlsignon&Arg01=notbase64")))
  End Sub

  <Fact>
  Public Sub AFileTransferClientIsRefusedItsInterface()
    Dim user As String = MakeUser()
    ' The AgentBrand names the file-transfer client. Even with the right password it is refused
    ' this interface with 2417.
    Dim doc As XmlDocument = Ask(New Web(), "Transaction=folderlist&AgentBrand=ValvoVex+DMZ+FTP&LoginName=" & user & "&Password=pw")
    Assert.Equal("2417", Code(doc))
    Assert.Equal("This interface is not allowed.", doc.SelectSingleNode("//ErrorDescription").InnerText)
  End Sub

  <Fact>
  Public Sub MachineccTakesTheRedirectedArguments()
    Dim user As String = MakeUser("ClientCertRequired=1")
    Dim web As New Web()
    Dim response As System.Net.Http.HttpResponseMessage = web.Get("/machine.aspx?Transaction=signon&LoginName=" & user & "&Password=pw")
    ' For a user who needs a client certificate, machine.aspx answers with a 302 to machinecc.aspx
    ' instead of an XML reply.
    Assert.Equal(System.Net.HttpStatusCode.Found, response.StatusCode)
    Assert.Equal("/machinecc.aspx", response.Headers.Location.OriginalString)
    ' No arguments in the URL: the sign-on comes from the session, and without a certificate it is refused as such.
    Dim doc As XmlDocument = Ask(web, "", "/machinecc.aspx")
    Assert.Equal("2415", Code(doc))
    Assert.Equal("A valid client certificate is required to sign on.", doc.SelectSingleNode("//ErrorDescription").InnerText)
    ' Without the session the redirect left, machinecc.aspx has no sign-on to take up and answers
    ' 2025.
    Assert.Equal("2025", Code(Ask(New Web(), "", "/machinecc.aspx")))
  End Sub

#Region "In this process, behind the licence check"

  ''' <summary>A request to machine.aspx (or the path, under the application's path) handled in this process, from the given address.</summary>
  Friend Class Request
    Inherits HttpWorkerRequest

    Private ReadOnly m_query As String
    Private ReadOnly m_remote As String
    Private ReadOnly m_path As String
    Private ReadOnly m_appPath As String
    ''' <summary>
    ''' SendResponseFromMemory appends each body chunk here, decoded as UTF-8.
    ''' </summary>
    Public ReadOnly Output As New StringWriter()

    ''' <summary>
    ''' Callers choose path and appPath so that a handler can be placed under an application path,
    ''' as SamlTests does with "/web".
    ''' </summary>
    Public Sub New(query As String, remote As String, Optional path As String = "/machine.aspx", Optional appPath As String = "/")
      m_query = query
      m_remote = remote
      m_path = path
      m_appPath = appPath
    End Sub

    Public Overrides Function GetUriPath() As String
      Return m_path
    End Function
    Public Overrides Function GetFilePath() As String
      Return m_path
    End Function
    Public Overrides Function GetAppPath() As String
      Return m_appPath
    End Function
    Public Overrides Function GetQueryString() As String
      Return m_query
    End Function
    Public Overrides Function GetRawUrl() As String
      ' The "?" is always added, so an empty query gives "/machine.aspx?".
      Return m_path & "?" & m_query
    End Function
    Public Overrides Function GetHttpVerbName() As String
      Return "GET"
    End Function
    Public Overrides Function GetHttpVersion() As String
      Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
      ' The local-only check reads this value, so passing another address makes the request look
      ' remote.
      Return m_remote
    End Function
    Public Overrides Function GetRemotePort() As Integer
      Return 40000
    End Function
    Public Overrides Function GetLocalAddress() As String
      Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
      Return 80
    End Function
    Public Overrides Sub SendStatus(code As Integer, description As String)
    End Sub
    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
    End Sub
    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
      Output.Write(Text.Encoding.UTF8.GetString(data, 0, length))
    End Sub
    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
    End Sub
    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
    End Sub
    Public Overrides Sub FlushResponse(finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
    End Sub
  End Class

  ''' <summary>Runs machine.aspx's MachineMain for the query; the SILMachine then holds that request.</summary>
  Private Shared Function Machine(query As String, Optional remote As String = "127.0.0.1") As SILMachine
    ' The environment is set before the SILMachine is made, so the code under test can find its
    ' web root and database. The port and database name default to 3307 and "dmz" unless
    ' DMZ_DBPORT and DMZ_DB are set.
    Environment.SetEnvironmentVariable("DMZ_WebRoot", Path.Combine(Web.Root, "src"))
    Environment.SetEnvironmentVariable("DMZ_ConnectionString", "Server=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("DMZ_DBPORT"), "3307") &
                                       ";Database=" & If(Environment.GetEnvironmentVariable("DMZ_DB"), "dmz") & ";Uid=dmz;Pwd=;CharSet=utf8mb4;")
    Dim context As New HttpContext(New Request(query, remote))
    ' Each call gets a fresh in-process session with a new Uid as its ID, a 20-minute timeout,
    ' cookie mode and write access. Sign-on state therefore never leaks between Machine calls.
    SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(Uid(), New SessionStateItemCollection(), New HttpStaticObjectsCollection(),
                                                                                            20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
    ' Setting HttpContext.Current makes any code that reads the ambient context see this same
    ' request.
    HttpContext.Current = context
    Dim m As New SILMachine()
    ' MachineMain runs the whole transaction from the query. The returned machine keeps its
    ' XMLResult and the request, so the tests can call its other methods next.
    m.MachineMain(context.Request, context.Response, context.Session, Nothing)
    Return m
  End Function

  <Fact>
  Public Sub LocalOnlyTransactionsFromAnotherAddressAnswer2976()
    Dim m As SILMachine = Machine("Transaction=usercheck&LoginName=x&Arg02=SSH", "192.0.2.7")
    Assert.Contains("<ErrorCode>2976</ErrorCode>", m.XMLResult)
    Assert.Contains("<ErrorCode>3400</ErrorCode>", Machine("Transaction=usercheck&LoginName=x&Arg02=SSH").XMLResult)
  End Sub

  <Fact>
  Public Sub UserCheckTellsWhatTheInterfaceNeeds()
    ' The wakeup query only gives the machine a request; UserCheck is then called directly for
    ' each user.
    Dim m As SILMachine = Machine("Transaction=wakeup")
    Dim ssh As String = MakeUser("SSHCertRequired=1, SSHCertPlusPW=1")
    ' With a required SSH certificate and a certificate-plus-password setting, both PWRequired and
    ' CertRequired are 1.
    Assert.Equal("<PWRequired>1</PWRequired><CertRequired>1</CertRequired><SecureRequired>0</SecureRequired><InterfaceAllowed>1</InterfaceAllowed>", m.UserCheck(ssh, "SSH", "1"))
    ' Allowed: web and secure FTP (bits 1, 3), not plain FTP or SSH.
    Dim ftpOnly As String = MakeUser("AllowedInterfaces=10, FTPCertRequired=1")
    ' For FTP with a required certificate, the password is not asked (0) and a secure connection
    ' is (1).
    Assert.Equal("<PWRequired>0</PWRequired><CertRequired>1</CertRequired><SecureRequired>1</SecureRequired><InterfaceAllowed>1</InterfaceAllowed>", m.UserCheck(ftpOnly, "FTP", "1"))
    Assert.EndsWith("<InterfaceAllowed>0</InterfaceAllowed>", m.UserCheck(ftpOnly, "SSH", "1"))
    ' Every other user here has Permission 10 from MakeUser. With Permission 6, FTP is not
    ' allowed.
    Dim temporary As String = MakeUser("Permission=6")
    Assert.EndsWith("<InterfaceAllowed>0</InterfaceAllowed>", m.UserCheck(temporary, "FTP", "1"))
    ' An unknown user where the default organisation takes no outside sign-ons is refused and audited.
    Dim unknown As String = "nobody" & Uid()
    Assert.Equal("", m.UserCheck(unknown, "SSH", "1"))
    ' The refusal is logged with error 2050 under the bare name, since no such user row exists.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Username=@p0 AND Error=2050", unknown)))
  End Sub

  <Fact>
  Public Sub SSHKeyCheckMatchesTheRegisteredKeyAndKeepsOthersOnce()
    Dim m As SILMachine = Machine("Transaction=wakeup")
    Dim user As String = MakeUser("SSHCertRequired=1")
    ' The key is registered as a row with CertType '1' and DataType '4' against the
    ' "<org>-<login>" username.
    Web.Sql("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, CertData) VALUES (@p0, @p1, 1, '1', '4', 'aa:bb')", Uid(), "1-" & user)
    Dim reply As String = m.HandleSSHKeyCheck(user, "aa:bb", "1")
    ' A matching key answers a 64-hex-digit challenge and no password, with nothing else before or
    ' after.
    Assert.Matches("^<Challenge>[0-9a-f]{64}</Challenge><PWRequired>0</PWRequired>$", reply)
    Assert.Equal("", m.HandleSSHKeyCheck(user, "cc:dd", "1"))
    ' The unmatched key is offered twice and refused both times, but the count below finds one
    ' CertType '3' row: a key not yet stored is kept once, not once per attempt.
    Assert.Equal("", m.HandleSSHKeyCheck(user, "cc:dd", "1"))
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM certinfo WHERE Username=@p0 AND CertType='3' AND CertData='cc:dd'", "1-" & user)))
    ' The key text "missing" has no registered match and is refused like any other unknown key.
    Assert.Equal("", m.HandleSSHKeyCheck(user, "missing", "1"))
    ' Where a key is not required, an unknown key falls back to the password.
    Dim plain As String = MakeUser()
    Assert.EndsWith("<PWRequired>1</PWRequired>", m.HandleSSHKeyCheck(plain, "ee:ff", "1"))
    ' Both unknown keys fall back to the password, including "missing", which a user who needs a
    ' key was refused.
    Assert.EndsWith("<PWRequired>1</PWRequired>", m.HandleSSHKeyCheck(plain, "missing", "1"))
  End Sub

  <Fact>
  Public Sub FTPClientCertCheckMatchesTheRegisteredCertificate()
    Dim m As SILMachine = Machine("Transaction=wakeup")
    Dim user As String = MakeUser("FTPCertRequired=1")
    Web.Sql("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, CertData) VALUES (@p0, @p1, 1, '1', '1', 'c0ffee')", Uid(), "1-" & user)
    ' The certificate is matched on the data argument ("c0ffee"). A match answers a challenge and
    ' no password.
    Assert.Matches("^<Challenge>[0-9a-f]{64}</Challenge><PWRequired>0</PWRequired>$", m.HandleFTPClientCertCheck(user, "CN", "c0ffee", "Issuer", "1"))
    Assert.Equal("", m.HandleFTPClientCertCheck(user, "CN", "badbad", "Issuer", "1"))
    ' A mismatch is audited under the full username with its own FTP client-certificate action.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM log WHERE Action='Security.FileSecFailFTPClientCert' AND Username=@p0", "1-" & user)))
    ' A user without FTPCertRequired is not refused for a wrong certificate and is asked for the
    ' password instead.
    Assert.EndsWith("<PWRequired>1</PWRequired>", Machine("Transaction=wakeup").HandleFTPClientCertCheck(MakeUser(), "CN", "badbad", "Issuer", "1"))
  End Sub

  <Fact>
  Public Sub FileGetDetailsMachineGivesTheSignedOnUsersFile()
    Dim user As String = MakeUser()
    ' The folder is owned by the signed-on user, so the file in it should be visible to that user.
    Dim folder As Integer = CInt(Web.Sql("INSERT INTO folders (InstID, Name, FolderPath, Owner) VALUES (1, @p0, CONCAT('/', @p0), @p1); SELECT LAST_INSERT_ID()", "f" & Uid(), "1-" & user))
    Dim file As Integer = CInt(Web.Sql("INSERT INTO files (InstID, FolderID, OriginalFilename, FileSize, UploadComplete) VALUES (1, @p0, 'report.txt', 12, 1); SELECT LAST_INSERT_ID()", folder))
    ' The sign-on still answers 3400, but its user is already in the session, so
    ' FileGetDetailsMachine works for that user.
    Dim m As SILMachine = Machine("Transaction=signon&LoginName=" & user & "&Password=pw")
    Dim details As String = m.FileGetDetailsMachine(CStr(file))
    Assert.StartsWith("<File><ID>" & file & "</ID>", details)
    Assert.Contains("<OriginalFilename>report.txt</OriginalFilename>", details)
    ' An ID that matches no file answers an empty string, not an error.
    Assert.Equal("", m.FileGetDetailsMachine("999999999"))
  End Sub

  <Fact>
  Public Sub ParseXMLListGivesTheCleanedItems()
    Dim m As SILMachine = Machine("Transaction=wakeup")
    Dim items As String() = Nothing
    Dim count As Integer
    ' Items are trimmed of surrounding whitespace. Entity text such as "&lt;" comes back as
    ' written, not decoded.
    Assert.True(m.ParseXMLList("<List><ID>12</ID><ID> a&lt;b </ID></List>", items, count))
    Assert.Equal(2, count)
    Assert.Equal("12", items(0))
    Assert.Equal("a&lt;b", items(1))
    ' The unclosed ID element makes the XML invalid, and ParseXMLList answers False.
    Assert.False(m.ParseXMLList("<List><ID>12</List>", items, count))
  End Sub

#End Region

End Class
