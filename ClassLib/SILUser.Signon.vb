Imports System.Net
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' Sign-on: the user's and the organisation's settings, sign-on by password, certificate or
  ''' authenticator, the user session (a usersessions row bound to the ASP.NET session), acting as
  ''' a user, the anonymous user or a guest, and the checks by client address.
  ''' Permission levels: 4 anonymous, 5 guest, 6 and up registered users (10 user, 30 organisation
  ''' administrator, 40 system administrator).
  ''' </summary>
  Partial Public Class SILUser

    Private Const AnonymousPermission As Integer = 4
    Private Const GuestPermission As Integer = 5

    Public LoginName As String = ""
    Public RealName As String = ""
    Public Email As String = ""
    Public MustChangePassword As Integer = 0
    Public SSHCertRequired As Integer = 0
    Public SSHCertPlusPW As Integer = 0
    Public FTPCertRequired As Integer = 0
    Public FTPCertPlusPW As Integer = 0
    Private m_status As String = ""
    Private m_salt As String = ""
    Private m_passwordHash As String = ""
    Private m_certRequired As Integer = 0
    Private m_allowedIPs As String = ""
    Private m_ipAddress As String = Nothing

    ' The organisation's settings (institutions row), loaded by GetInstInfo.
    Public InstName As String = ""
    Public InstBaseURL As String = ""
    Public InstStylesheetFile As String = ""
    Public InstMinCertKey As Integer = 0
    Public InstPackageFlags As Integer = 0
    Public InstLayoutWidth As String = ""
    Public InstLayoutWidthUnit As String = ""
    Public InstLayoutAlignment As String = ""
    Public InstGuestAccessSelfProvisionType As Integer = 0
    Public InstRequireUniqueFullNames As Integer = 0
    Public InstPassStrength As Integer = 0
    Public InstPassLength As Integer = 0
    Public InstMessagesCleanType As Integer = 0
    Public InstTempUserOpts As Integer = 0
    Public InstLangOrgDefault As String = ""
    Public InstEnforceMaxAttchDownloads As Integer = 0
    Public InstDefaultUserCustomMsgExpiration As Integer = 0
    Public InstDefaultOrgMaxDownloads As Integer = 0
    Public InstDefaultHomeFolderPath As String = ""

    ''' <summary>The client's address: REMOTE_ADDR unless set from the session or a trusted caller.</summary>
    Public Property IPAddress As String
      Get
        If m_ipAddress Is Nothing Then ComputeIpAddress()
        Return m_ipAddress
      End Get
      Set(value As String)
        m_ipAddress = value
      End Set
    End Property

    Public Sub ComputeIpAddress()
      m_ipAddress = If(siGlobs.MyRequest Is Nothing, "", If(siGlobs.MyRequest.UserHostAddress, ""))
    End Sub

    Public Sub SetIPAddress(ip As String)
      If Not String.IsNullOrEmpty(ip) Then m_ipAddress = ip
    End Sub

    ''' <summary>Takes the address the caller names only when the request comes from a trusted host.</summary>
    Public Sub SetIPAddressIfTrusted(ip As String)
      If Not String.IsNullOrEmpty(ip) AndAlso siGlobs.MyRequest IsNot Nothing AndAlso IsIPTrusted(InstID, siGlobs.MyRequest.UserHostAddress) Then m_ipAddress = ip
    End Sub

    ''' <summary>This machine's own address (loopback or one of its interfaces).</summary>
    Public Function IsIPLocal(ip As String) As Boolean
      Dim address As System.Net.IPAddress = Nothing
      If Not System.Net.IPAddress.TryParse(If(ip, ""), address) Then Return False
      If System.Net.IPAddress.IsLoopback(address) Then Return True
      Try
        Return Dns.GetHostAddresses(Dns.GetHostName()).Contains(address)
      Catch ex As Sockets.SocketException
        Return False
      End Try
    End Function

    ''' <summary>A gateway or server allowed to speak for clients: this machine or the TrustedIPs setting.</summary>
    Public Function IsIPTrusted(instID As Integer, ip As String) As Boolean
      Return IsIPLocal(ip) OrElse InIPList(SystemSettings.GetSetting("TrustedIPs", ""), ip)
    End Function

    Private Shared Function InIPList(list As String, ip As String) As Boolean
      For Each entry As String In list.Split(","c)
        entry = entry.Trim()
        If entry <> "" AndAlso ip IsNot Nothing AndAlso (ip = entry OrElse (entry.EndsWith(".") AndAlso ip.StartsWith(entry))) Then Return True
      Next
      Return False
    End Function

    ''' <summary>The user may sign on from the client's address (users.AllowedIPs, empty = anywhere); else error 2977.</summary>
    Public Function AllowedAtHost(loginName As String) As Boolean
      If m_allowedIPs = "" OrElse InIPList(m_allowedIPs, IPAddress) Then Return True
      ErrorCode = 2977
      ErrorDescription = siGlobs.objI11N.GetMsg(21001, IPAddress)
      Return False
    End Function

    ''' <summary>Loads the organisation's settings.</summary>
    Public Sub GetInstInfo(instID As Integer, Optional mustExist As Boolean = False)
      Dim table As DataTable = siGlobs.objWrap.Query("SELECT * FROM institutions WHERE ID=@p0", instID)
      If table.Rows.Count = 0 Then
        If mustExist Then Throw New ArgumentException("No organisation " & instID)
        Return
      End If
      Dim inst As SILDictionary(Of String, String) = SILDBWrap.RowToDictionary(table.Rows(0))
      Me.InstID = instID
      InstName = inst("Name")
      InstBaseURL = inst("BaseURL")
      InstStylesheetFile = inst("StylesheetFile")
      InstMinCertKey = CInt(inst("MinCertKey"))
      InstPackageFlags = CInt(inst("PackageFlags"))
      InstLayoutWidth = inst("LayoutWidth")
      InstLayoutWidthUnit = inst("LayoutWidthUnit")
      InstLayoutAlignment = inst("LayoutAlignment")
      InstGuestAccessSelfProvisionType = CInt(inst("GuestAccessSelfProvisionType"))
      InstRequireUniqueFullNames = CInt(inst("RequireUniqueFullNames"))
      InstPassStrength = CInt(inst("PassStrength"))
      InstPassLength = CInt(inst("PassLength"))
      InstMessagesCleanType = CInt(inst("MessagesCleanType"))
      InstTempUserOpts = CInt(inst("TempUserOpts"))
      InstLangOrgDefault = inst("LangOrgDefault")
      InstEnforceMaxAttchDownloads = CInt(inst("EnforceMaxAttchDownloads"))
      InstDefaultUserCustomMsgExpiration = CInt(inst("DefaultUserCustomMsgExpiration"))
      InstDefaultOrgMaxDownloads = CInt(inst("DefaultOrgMaxDownloads"))
      InstDefaultHomeFolderPath = inst("DefaultHomeFolderPath")
    End Sub

    Private Sub LoadUser(row As DataRow)
      Dim user As SILDictionary(Of String, String) = SILDBWrap.RowToDictionary(row)
      Username = user("Username")
      LoginName = user("LoginName")
      InstID = CInt(user("InstID"))
      Permission = CInt(user("Permission"))
      RealName = user("RealName")
      Email = user("Email")
      MustChangePassword = CInt(user("MustChangePassword"))
      SSHCertRequired = CInt(user("SSHCertRequired"))
      SSHCertPlusPW = CInt(user("SSHCertPlusPW"))
      FTPCertRequired = CInt(user("FTPCertRequired"))
      FTPCertPlusPW = CInt(user("FTPCertPlusPW"))
      m_status = user("Status")
      m_salt = user("Salt")
      m_passwordHash = user("Password")
      m_certRequired = CInt(user("ClientCertRequired"))
      m_allowedIPs = user("AllowedIPs")
      GetInstInfo(InstID)
    End Sub

    Private Sub ClearUser(name As String, permission As Integer)
      Username = name
      LoginName = name
      Me.Permission = permission
      RealName = ""
      Email = ""
      MustChangePassword = 0
      SSHCertRequired = 0 : SSHCertPlusPW = 0 : FTPCertRequired = 0 : FTPCertPlusPW = 0
      m_status = "" : m_salt = "" : m_passwordHash = "" : m_certRequired = 0 : m_allowedIPs = ""
    End Sub

    ''' <summary>
    ''' Finds the user by login name, in the given organisation when one is given, else in the one
    ''' organisation that has it, and loads the user. Answers the user's organisation, 0 (and an
    ''' empty Username) when there is none.
    ''' </summary>
    Public Function DiscoverInstID(loginName As String, instID As String, ByRef auditMoreInfo As String, Optional unused As Boolean = False) As Integer
      Dim users As DataTable
      If Val(instID) > 0 Then
        users = siGlobs.objWrap.Query("SELECT * FROM users WHERE LoginName=@p0 AND InstID=@p1 AND Deleted=0", If(loginName, ""), CInt(Val(instID)))
      Else
        users = siGlobs.objWrap.Query("SELECT * FROM users WHERE LoginName=@p0 AND Deleted=0", If(loginName, ""))
      End If
      If users.Rows.Count <> 1 Then
        ClearUser("", AnonymousPermission)
        auditMoreInfo = If(users.Rows.Count = 0, "Unknown user.", "The login name is in more than one organization.")
        Return 0
      End If
      LoadUser(users.Rows(0))
      Return Me.InstID
    End Function

    ''' <summary>Loads a user by the unique user name; 40 when found.</summary>
    Public Function fillInfo(username As String, Optional unused1 As Boolean = False, Optional unused2 As String = "", Optional unused3 As Boolean = False) As Integer
      Dim users As DataTable = siGlobs.objWrap.Query("SELECT * FROM users WHERE Username=@p0 AND Deleted=0", If(username, ""))
      If users.Rows.Count = 0 Then Return 30
      LoadUser(users.Rows(0))
      Return 40
    End Function

    ''' <summary>Signs on with login name and password (or, on a client-certificate page, a certificate registered to the user).</summary>
    Public Function SignonWithCredentials(loginName As String, password As String, unused3 As Boolean, orgID As String, unused5 As String,
                                          iface As Integer, logonIface As Integer, challenge As String, unused9 As Boolean, unused10 As Boolean) As Boolean
      ErrorCode = 0 : ErrorDescription = ""
      Dim moreInfo As String = ""
      DiscoverInstID(loginName, orgID, moreInfo)
      If Username = "" Then Return FailSignon(loginName, orgID, 2025, siGlobs.objI11N.GetMsg(20006), moreInfo)
      If Not ClientCertMatchesUser() Then
        If m_certRequired <> 0 Then Return FailSignon(loginName, orgID, 2415, siGlobs.objI11N.GetMsg(20214), "No registered client certificate.")
        If Not siGlobs.objCrypt.CheckPassword(m_salt, password, m_passwordHash) Then Return FailSignon(loginName, orgID, 2025, siGlobs.objI11N.GetMsg(20006), "Incorrect password.")
      End If
      Return CompleteSignon(loginName, orgID)
    End Function

    ''' <summary>Signs on the user an authenticator vouches for (SAML assertion, password-change code).</summary>
    Public Function SignonWithAuthenticator(authenticator As IAuthenticator, isRedirector As Boolean, orgID As String, unused4 As String,
                                            iface As Integer, logonIface As Integer, unused7 As Boolean, unused8 As Boolean, unused9 As Boolean) As Boolean
      ErrorCode = 0 : ErrorDescription = ""
      If authenticator Is Nothing OrElse Not authenticator.Authenticate() Then
        Return FailSignon(If(authenticator Is Nothing, "", authenticator.LoginName), orgID, 2025, siGlobs.objI11N.GetMsg(20006), If(authenticator Is Nothing, "", authenticator.StatusDescription))
      End If
      Dim moreInfo As String = ""
      DiscoverInstID(authenticator.LoginName, orgID, moreInfo)
      If Username = "" Then Return FailSignon(authenticator.LoginName, orgID, 2025, siGlobs.objI11N.GetMsg(20006), moreInfo)
      Return CompleteSignon(authenticator.LoginName, orgID)
    End Function

    Private Function CompleteSignon(loginName As String, orgID As String) As Boolean
      If m_status <> "active" Then Return FailSignon(loginName, orgID, 2974, siGlobs.objI11N.GetMsg(20005), "Account is " & m_status & ".")
      If Not AllowedAtHost(loginName) Then Return FailSignon(loginName, orgID, ErrorCode, ErrorDescription, ErrorDescription)
      InsertSession("", "", Nothing)
      Return True
    End Function

    Private Function FailSignon(loginName As String, orgID As String, code As Integer, description As String, auditText As String) As Boolean
      Dim instForAudit As String = If(InstID > 0, CStr(InstID), orgID)
      siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SignOn, instForAudit, loginName, "", "", "", "", "", "", IPAddress, code, "", "", "", "", auditText, "", "", "", 0, "", "", "", "")
      ActAsAnonymousInInst(CInt(Val(instForAudit)))
      ErrorCode = code
      ErrorDescription = description
      Return False
    End Function

    ''' <summary>
    ''' The request's client certificate has its hash registered to this user in certinfo, or is the
    ''' one certtouser.aspx found this user by (FromCertToUser).
    ''' </summary>
    Private Function ClientCertMatchesUser() As Boolean
      If siGlobs.MyRequest Is Nothing Then Return False
      Dim cert As SILClientCert = SILUtility.MakeCertWrapperFromRequest(siGlobs.MyRequest)
      If Not cert.IsPresent Then Return False
      If cert.IsGateWayCertificatePresent AndAlso Not IsIPTrusted(0, siGlobs.MyRequest.UserHostAddress) Then Return False
      Dim hash As String = cert.GetX509Certificate2().GetCertHashString()
      If siGlobs.FromCertToUser <> "" AndAlso String.Equals(siGlobs.CertToUser, InstID & "/" & LoginName & "/" & hash, StringComparison.OrdinalIgnoreCase) Then Return True
      Return siGlobs.objWrap.Scalar("SELECT ID FROM certinfo WHERE Username=@p0 AND CertType='1' AND DataType='1' AND CertData=@p1", Username, hash) IsNot Nothing
    End Function

    ''' <summary>Resumes as a signed-on user by user name (no password): False when there is no such active user.</summary>
    Public Function ActAs(username As String, unused As String, Optional iface As Integer = 1, Optional logonIface As Integer = -1) As Boolean
      If fillInfo(username) <> 40 OrElse m_status <> "active" Then
        ActAsAnonymous()
        Return False
      End If
      Return True
    End Function

    Public Sub ActAsAnonymous()
      ClearUser("Anonymous", AnonymousPermission)
    End Sub

    Public Sub ActAsAnonymousInInst(instID As Integer)
      ActAsAnonymous()
      Me.InstID = 0 ' GetInstInfo sets it where the organisation exists
      GetInstInfo(instID)
    End Sub

    ''' <summary>Acts as the guest with this e-mail address in the organisation.</summary>
    Public Sub ActAsGuestInInst(instID As Integer, email As String, authorizedThisSession As Boolean)
      ClearUser("Guest", GuestPermission)
      Me.Email = If(email, "")
      Me.InstID = instID
      GetInstInfo(instID)
    End Sub

    Public Function IsAnonymous() As Boolean
      Return Permission <= AnonymousPermission
    End Function

    Public Function IsGuest() As Boolean
      Return Permission = GuestPermission
    End Function

    Public Function IsCurrentUser(username As String) As Boolean
      Return Not IsAnonymous() AndAlso String.Equals(username, Me.Username, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The current user may use the right ("sendas", "viewmsgs") over another user's account: his
    ''' own, or any account of his organisation for an organisation administrator (30), any account
    ''' for a system administrator (40).
    ''' </summary>
    Public Function MayXUser(username As String, instID As Integer, right As String, level As Integer) As Boolean
      If IsCurrentUser(username) Then Return True
      If Permission >= 40 Then Return True
      If Permission < 30 OrElse instID <> Me.InstID Then Return False
      Return siGlobs.objWrap.Scalar("SELECT ID FROM users WHERE Username=@p0 AND InstID=@p1 AND Deleted=0", If(username, ""), instID) IsNot Nothing
    End Function

    Public Function IsRequiredChangePassword() As Boolean
      Return Not IsAnonymous() AndAlso MustChangePassword <> 0
    End Function

    ''' <summary>The identity part of the pages' XML.</summary>
    Public Function XMLIdentity(unused As String) As String
      Return SILUtility.MakeTag("Identity",
        SILUtility.MakeTag("Username", SILUtility.XHTMLClean(Username)),
        SILUtility.MakeTag("LoginName", SILUtility.XHTMLClean(LoginName)),
        SILUtility.MakeTag("RealName", SILUtility.XHTMLClean(RealName)),
        SILUtility.MakeTag("Email", SILUtility.XHTMLClean(Email)),
        SILUtility.MakeTag("Permission", Permission),
        SILUtility.MakeTag("IsAnonymous", If(IsAnonymous(), "1", "0")),
        SILUtility.MakeTag("InstID", InstID),
        SILUtility.MakeTag("InstName", SILUtility.XHTMLClean(InstName)),
        SILUtility.MakeTag("StylesheetFile", SILUtility.XHTMLClean(InstStylesheetFile)),
        SILUtility.MakeTag("CsrfToken", siGlobs.objUtility.GetCT()))
    End Function

    ' ---- The user session: a usersessions row for the ASP.NET session, and its values in the session.

    Private ReadOnly Property SessionTimeoutMinutes As Integer
      Get
        Return CInt(Val(SystemSettings.GetSetting("SessionTimeout", "20")))
      End Get
    End Property

    ''' <summary>
    ''' The user name of the session's active row ("Guest" for a guest) when it is the one the
    ''' session names, with its organisation and guest access code; "" when there is none.
    ''' </summary>
    Public Function LookupActiveSession(username As String, sessionID As String, Optional ByRef instID As String = "", Optional ByRef accessCode As String = "") As String
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT Username, InstID, AccessCode FROM usersessions WHERE SessionID=@p0 AND LastActivity > NOW() - INTERVAL @p1 MINUTE",
                                                    If(sessionID, ""), SessionTimeoutMinutes)
      If rows.Rows.Count = 0 OrElse String.IsNullOrEmpty(username) OrElse Not String.Equals(CStr(rows.Rows(0)("Username")), username, StringComparison.OrdinalIgnoreCase) Then Return ""
      instID = SILDBWrap.MakeNonNull(rows.Rows(0)("InstID"), "")
      accessCode = SILDBWrap.MakeNonNull(rows.Rows(0)("AccessCode"), "")
      Return CStr(rows.Rows(0)("Username"))
    End Function

    ''' <summary>Starts the session row of the current user (a guest's with its access code) and keeps the user in the session.</summary>
    Public Sub InsertSession(unused As String, accessCode As String, unused3 As Object)
      Dim sessionID As String = siGlobs.objSession.SessionId
      siGlobs.objWrap.Execute("DELETE FROM usersessions WHERE SessionID=@p0", sessionID)
      siGlobs.objWrap.Execute("INSERT INTO usersessions (SessionID, Username, InstID, AccessCode, IPAddress, Created, LastActivity) VALUES (@p0, @p1, @p2, @p3, @p4, NOW(), NOW())",
                              sessionID, Username, InstID, If(accessCode, ""), IPAddress)
      siGlobs.objSession.SetValue("MyUsername", Username)
      siGlobs.objSession.SetValue("MyPermission", CStr(Permission))
      siGlobs.objSession.SetValue("MyInstID", CStr(InstID))
      siGlobs.objSession.SetValue("MyIPAddress", IPAddress)
      siGlobs.objSession.SetValue("MyEmail", Email)
    End Sub

    Public Sub UpdateSession()
      siGlobs.objWrap.Execute("UPDATE usersessions SET LastActivity=NOW() WHERE SessionID=@p0", siGlobs.objSession.SessionId)
    End Sub

    ''' <summary>Ends the session row and drops the user from the session.</summary>
    Public Sub RemoveSession()
      siGlobs.objWrap.Execute("DELETE FROM usersessions WHERE SessionID=@p0", siGlobs.objSession.SessionId)
      For Each key As String In {"MyUsername", "MyPermission", "MyIPAddress", "MyEmail", "MyMustChangePassword"}
        siGlobs.objSession.RemoveValue(key)
      Next
    End Sub

    ''' <summary>Ends the session row and empties the whole session.</summary>
    Public Sub ClearSession()
      siGlobs.objWrap.Execute("DELETE FROM usersessions WHERE SessionID=@p0", siGlobs.objSession.SessionId)
      siGlobs.objSession.Clear()
    End Sub

    ''' <summary>Audits a sign-on of the user; "True" when written.</summary>
    Public Function LogSignon(username As String, unused As String, unused3 As Boolean) As String
      siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SignOn, CStr(InstID), username, "", "", "", "", "", "", IPAddress, 0, "", "", "", "", "Signed on.", "", "", "", 0, "", "", "", "")
      Return "True"
    End Function

    ''' <summary>Audits a sign-off of the user; "True" when written.</summary>
    Public Function LogSignoff(username As String, ipAddress As String) As String
      siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SignOff, CStr(InstID), username, "", "", "", "", "", "", ipAddress, 0, "", "", "", "", "Signed off.", "", "", "", 0, "", "", "", "")
      Return "True"
    End Function

  End Class

End Namespace
