Imports System.IO
Imports System.IO.Path
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Application.Contracts.Users

Partial Public Class SILMachine
#Region "Private data members"
  ' All of these are disposed by the time the request is complete
  Private siGlobs As SILGlobals
  Private RemoteIP As String
  Private ErrorCode As Integer
  Private ErrorDescription As String
  Private objXMLDoc As XmlDocument
  Private CertKey As Object
#End Region ' Private data members

  Public ReadOnly OutputEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

#Region "ProcessXMLRequest"
  Private _XMLResult As String = ""
  Public ReadOnly Property XMLResult As String
    Get
      Return _XMLResult
    End Get
  End Property
  ''' ----------------------------------------------------------------------------
  ''' <summary>
  '''   Parses a complete XML document that contains a single node, 
  ''' consisting of 0+ child nodes, each containing a single simple string value.
  ''' Clean the list items of HTML/XML before putting them into the list for display 
  ''' <param name="sXML">XML string</param>
  ''' <param name="arrText">List of string values, passed by reference</param>
  ''' <param name="arrSize">Count of items returned via arrText</param>
  ''' <returns>True if parse succeded, false if not</returns>
  ''' </summary>
  Public Function ParseXMLList(ByVal sXML As String, ByRef arrText As String(), ByRef arrSize As Integer) As Boolean
    Dim i As Integer
    Dim node As XmlElement

    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "ParseXMLList: start, sXML = " & sXML)

    ParseXMLList = False
    ' Any exception, including malformed XML, ends here with a False result. If the failure
    ' comes after the ReDim, arrText and arrSize may hold partial values.
    Try
      ' NOTE VB requires the array elememt counts - NOT array size counts.
      ' Our XML dtd is for list elements, but our caller function declares arrays that are
      ' of size 1 greater so we translate here.
      node = Core.Xml.GetSafeNonValidatingXmlDocumentFromString(sXML).DocumentElement
      ' ReDim takes an upper bound, so the array is one longer than the node count. With 3 child
      ' nodes, arrText gets indices 0 to 3, arrSize is 3 and arrText(3) is left as Nothing.
      ReDim arrText(node.ChildNodes.Count)
      arrSize = node.ChildNodes.Count
      siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "ParseXMLList: array length = " & arrSize)

      For i = 0 To node.ChildNodes.Count - 1
        ' InnerText flattens any markup inside the item. XHTMLClean then runs on that text, and
        ' the result is trimmed.
        arrText(i) = Trim(SILUtility.XHTMLClean(node.ChildNodes.Item(i).InnerText, True))
        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "ParseXMLList: array(" & i & ") = " & arrText(i))
      Next
      ParseXMLList = True
    Catch
    End Try
    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "ParseXMLList: end; returning " & ParseXMLList)
  End Function
#End Region ' ProcessXMLRequest

#Region "Login Screen"
  ''' <summary>
  ''' This only records error 2056 with a message naming ID. The caller reads ErrorCode and
  ''' ErrorDescription, and the return value is always "".
  ''' </summary>
  Public Function WarnBadID(ID As String) As String
    ErrorCode = 2056
    ErrorDescription = siGlobs.objI11N.GetMsg(60000, ID)
    WarnBadID = ""
  End Function

#End Region ' Login Screen

#Region "IsAllowedExternal"
  Public Function IsAllowedExternal(ByVal InterfaceName As String) As Boolean
    Dim res As Boolean
    Dim oRs As SILDictionary(Of String, String)
    Dim sql As String

    ' Get a user's sign on access from interface #1 (default inst)

    sql = "SELECT Authmethod,DefaultFTPCertRequired,DefaultSSHCertRequired FROM Institutions WHERE DefaultInst=1;"
    oRs = siGlobs.objWrap.DoReadQueryRow(sql, True)
    ' With no default organisation row, every external sign-on is refused. Authmethod is tested
    ' before the cert flags, so 0 blocks all interfaces.
    If oRs Is Nothing Then
      res = False
    ElseIf oRs("Authmethod") = 0 Then
      ' 0 = prohibit user sign on.
      ' 1 = allow user sign on.
      ' We assume that this page is being accessed from an external network interface.  (The PHP code #ifdef's out the
      ' invalid instances.)  Therefore we block any external access from this path.
      res = False
    ElseIf InterfaceName = "SSH" And oRs("DefaultSSHCertRequired") = 1 Then
      ' Allow SSH user sign on if cert not required from interface.
      res = False
    ElseIf InterfaceName = "FTP" And oRs("DefaultFTPCertRequired") = 1 Then
      ' Allow FTP user sign on if cert not required from interface.
      res = False
    Else
      res = True
    End If
    Return res
  End Function
#End Region

#Region "Cert login/initial authentication"
  ' Checks the client presented cert during TLS cert level authentication.
  Public Function HandleFTPClientCertCheck(ByVal LoginName As String, ByVal CertCN As String, ByVal KeyHash As String,
                                          ByVal IssuerCN As String, Optional InstID As String = "") As String
    Dim Challenge As String
    Dim PWRequired As Boolean
    Dim PWReset As Boolean
    Dim loweredName As String
    loweredName = LoginName.ToLower()
    ' extended info for auditing failures that were by username
    Dim AuditMoreInfo As String = String.Empty

    siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(loweredName, InstID, AuditMoreInfo, False)
    If siGlobs.objUser.Username = "" Then
      ' Do FTP crypto permission checking.
      If IsAllowedExternal("FTP") Then
        ' User not found. We fail the client cert check so that the user is asked for their username and
        ' password. This is so that old FTP clients continue to work with cert based logins.
        PWReset = True
      Else
        ErrorCode = 2050
        ErrorDescription = siGlobs.objI11N.GetMsg(60001)
        siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailCurrentUser, siGlobs.objUser.InstID.ToString(), loweredName, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, "FTP", String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
      End If
    Else
      ' Permission 6 users are refused here, with an audit entry. The early Return skips the
      ' challenge, so no MyChallenge value is stored.
      If siGlobs.objUser.Permission = 6 Then
        ErrorCode = 2417
        ErrorDescription = siGlobs.objI11N.GetMsg(60039)
        siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailCurrentUser, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, "FTP", String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
        Return ""
      Else
        ' Check if user can sign on now
        siGlobs.objUser.GetInstInfo(siGlobs.objUser.InstID, True)
        If siGlobs.objEngine.userEngine.UserCheckClientCert(siGlobs.objUser.Username, 3, True, Nothing, CertCN, KeyHash, IssuerCN, PWRequired, PWReset) = False Then
          siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailFTPClientCert, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, siGlobs.objEngine.ErrorCode, KeyHash, CertCN, IssuerCN, String.Empty, siGlobs.objEngine.ErrorDescription, "", "", "", 0, "", "", "", "")
          ' After a failed cert check, PWRequired decides the outcome. True keeps the engine's
          ' error and the check returns "". False turns the failure into a password prompt.
          If PWRequired Then
            ErrorCode = siGlobs.objEngine.ErrorCode
            ErrorDescription = siGlobs.objEngine.ErrorDescription
          Else
            PWReset = True
          End If
        End If
      End If
    End If

    ' Indicate success or failure to caller
    If ErrorCode = 0 Then
      siGlobs.objEngine.ClearError()
      ' The challenge is built from the session id and kept in the session as MyChallenge for
      ' the follow-up password check. Both happen only when ErrorCode is 0.
      Challenge = ServiceAuthenticator.CreateChallenge(siGlobs.objSession.SessionId)
      ' The PWRequired tag carries PWReset, not PWRequired. It is set when the user was not
      ' found or the cert failed without a password requirement, so those cases fall back to a
      ' password prompt.
      HandleFTPClientCertCheck = SILUtility.MakeTag("Challenge", Challenge) &
          SILUtility.MakeTag("PWRequired", SILUtility.BoolToStr(PWReset))
      siGlobs.objSession.SetValue("MyChallenge", Challenge)
    Else
      Return ""
    End If
  End Function

  ' Checks the client presented SSH key during TLS cert level authentication.
  Public Function HandleSSHKeyCheck(ByVal LoginName As String, ByVal KeyHash As String, Optional InstID As String = "") As String

    Dim PWRequired As String = "0"
    Dim Challenge As String
    Dim TotalChallengeSettings As String
    Dim loweredName As String
    loweredName = LoginName.ToLower()
    ' ErrorCode is reset here because the reply below depends only on it.
    ErrorCode = 0
    ' extended info for auditing failures that were by username
    Dim AuditMoreInfo As String = String.Empty

    siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(loweredName, InstID, AuditMoreInfo, False)

    ' Reset for SSH 
    siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)

    If siGlobs.objUser.Username = "" Then
      If IsAllowedExternal("SSH") Then
        PWRequired = "1"
      Else
        ErrorCode = 2050
        ErrorDescription = siGlobs.objI11N.GetMsg(60001)
      End If
    Else
      If siGlobs.objUser.Permission = 6 Then
        ErrorCode = 2417
        ErrorDescription = siGlobs.objI11N.GetMsg(60039)
        siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailCurrentUser, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, "SSH", String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
        Return ""
      Else
        PWRequired = siGlobs.objUser.SSHCertPlusPW
        ' Read cert record.
        If KeyHash = "missing" Then
          If siGlobs.objUser.SSHCertRequired = 1 Then
            ErrorCode = 2416
            ErrorDescription = siGlobs.objI11N.GetMsg(60038)
            siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailSSHClientCert, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, KeyHash, String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
          Else
            ' No key was verified, so the password is required.
            PWRequired = "1"
          End If
        Else
          ' Only a row with CertType=1 and DataType=4 matching this user and hash accepts the
          ' key. Single quotes are doubled so each value stays inside its SQL string literal.
          If siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=1 AND DataType=4 AND CertData='" & Replace(KeyHash, "'", "''") & "'", False) = True Then
            ' Keyhash found used correctly.
            ErrorCode = 0
          Else
            ' An unmatched hash is stored once as CertType=3. The Exists check stops a second
            ' row for the same user and hash on repeated attempts.
            If siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=3 AND DataType=4 AND CertData='" & Replace(KeyHash, "'", "''") & "'", False) = False Then
              ' Keyhash not a certificate hash- attempt to add it
              ' Add a new defined authorized key.
              Dim NewID As String
              siGlobs.objUtility.MakeNewCertID(NewID)
              Dim oDML As New DMLRecord(siGlobs, "certinfo")
              oDML.AddColumn("ID", NewID, False)
              oDML.AddColumn("Username", siGlobs.objUser.Username, False)
              oDML.AddColumn("InstID", siGlobs.objUser.InstID, False)
              oDML.AddColumn("CertType", 3, False)
              oDML.AddColumn("DataType", 4, False)
              oDML.AddColumn("Timestamp", Date.Now, False)
              oDML.AddColumn("CertData", KeyHash, False)
              oDML.DoInsert()
            End If

            ' The code depends on whether the user has any CertType=1 key at all. With one, the
            ' presented key is a different key (2414). With none, the user has no key on file
            ' (2415).
            If siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=1 AND DataType=4;", False) = True Then
              ErrorCode = 2414
              ErrorDescription = siGlobs.objI11N.GetMsg(60003)
            Else
              ErrorCode = 2415
              ErrorDescription = siGlobs.objI11N.GetMsg(60002)
            End If
            siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailSSHClientCert, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, KeyHash, String.Empty, String.Empty, String.Empty, ErrorDescription & ".  " & siGlobs.objI11N.GetMsg(60036, KeyHash), "", "", "", 0, "", "", "", "")

            ' Determine appropriate response.
            If siGlobs.objUser.SSHCertRequired = 0 Then
              ErrorCode = 0
              PWRequired = "1"
            End If
          End If
        End If
      End If
    End If


    ' Indicate success or failure to caller
    If ErrorCode = 0 Then
      ' Set things up for the follow-up password check
      Challenge = ServiceAuthenticator.CreateChallenge(siGlobs.objSession.SessionId)

      TotalChallengeSettings = ""
      TotalChallengeSettings &= SILUtility.MakeTag("Challenge", Challenge)
      TotalChallengeSettings &= SILUtility.MakeTag("PWRequired", PWRequired)
      HandleSSHKeyCheck = TotalChallengeSettings
      siGlobs.objSession.SetValue("MyChallenge", Challenge)
    Else
      Return ""
    End If
  End Function

#End Region  ' Cert login/initial authentication

#Region "Dash Login"
  Public Function UserCheck(ByVal LoginName As String, ByVal InterfaceName As String, Optional ByVal InstID As String = "") As String
    '--
    '-- Given a username and an interface (HTTP, HTTPS, FTP, FTPS, SSH), figures out which
    '-- org is going to be used, then checks for details such as the presence of a cert and
    '-- the requirement for a cert.  This gets called from the login page on each TAB out of
    '-- the username textbox, and immediately after login (before password is entered), so
    '-- that the following password prompt fields can immediately show up.
    '--

    Dim PasswordRequired As String = "0"
    Dim CertRequired As String = "0"
    Dim AuthMethod As String = "1"
    Dim SecureLoginRequired As String = "0"
    Dim loweredName As String
    ErrorCode = 0
    loweredName = LoginName.ToLower()

    ' extended info for auditing failures that were by username
    Dim AuditMoreInfo As String = String.Empty

    ' DiscoverInstID fills objUser. Every Username and Permission test below depends on this
    ' call running first.
    siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(loweredName, InstID, AuditMoreInfo, False)
    siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)

    If siGlobs.objUser.AllowedAtHost(loweredName) = True Then

      If siGlobs.objUser.Username = String.Empty Then
        ' LOGIN USER NOT FOUND.  (Probably typo.)
        ' Must determine the appropriate user.InstID for the current interface.  For the case of first-time visitors,
        ' we must figure out which Institution the first-time visitor really belongs to.  We start with the default
        ' one.
        ' This sets their InstID and possibly the default cert settings if they're first-time users.
        If IsAllowedExternal(InterfaceName) = True Then
          PasswordRequired = "1"
        Else
          ' Login blocked from the current interface.
          ErrorCode = 2050
          ErrorDescription = siGlobs.objI11N.GetMsg(60001)
          siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailCurrentUser, siGlobs.objUser.InstID.ToString(), loweredName, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode, InterfaceName, String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
        End If
      Else
        ' LOGIN USER WAS FOUND.
        If siGlobs.objUser.Permission = 6 Then
          ' don't allow ssh/ftp etc
          AuthMethod = "0"
          siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FileSecFailCurrentUser, siGlobs.objUser.InstID.ToString(), siGlobs.objUser.Username, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, 2417, InterfaceName, String.Empty, String.Empty, String.Empty, siGlobs.objI11N.GetMsg(60039), "", "", "", 0, "", "", "", "")
        Else

          ' Check if interface is allowed.
          Select Case LCase(InterfaceName)
            Case "ssh" ' SSH
              If siGlobs.objUser.IsAllowedFromInterface(4) = True Then
                CertRequired = siGlobs.objUser.SSHCertRequired
                PasswordRequired = siGlobs.objUser.SSHCertPlusPW
              Else
                AuthMethod = "0"
              End If
            Case "ftp" ' FTP
              If siGlobs.objUser.IsAllowedFromInterface(3) Then
                ' SecureRequired is 1 only when interface 3 is allowed and interface 2 is not.
                If siGlobs.objUser.IsAllowedFromInterface(2) = True Then
                  SecureLoginRequired = "0"
                Else
                  SecureLoginRequired = "1"
                End If
                CertRequired = siGlobs.objUser.FTPCertRequired
                PasswordRequired = siGlobs.objUser.FTPCertPlusPW
              Else
                AuthMethod = "0"
              End If
          End Select
        End If
      End If
    Else
      ' When AllowedAtHost fails, the error comes from objUser and the reply is empty.
      ErrorCode = siGlobs.objUser.ErrorCode
      ErrorDescription = siGlobs.objUser.ErrorDescription
    End If

    If ErrorCode = 0 Then
      ' Format the reply.
      UserCheck = SILUtility.MakeTag("PWRequired", PasswordRequired) &
                  SILUtility.MakeTag("CertRequired", CertRequired) &
                  SILUtility.MakeTag("SecureRequired", SecureLoginRequired) &
                  SILUtility.MakeTag("InterfaceAllowed", AuthMethod)
    Else
      UserCheck = ""
    End If
  End Function
  ''' <summary>
  ''' This only records error 4400 for the caller to report.
  ''' </summary>
  Public Sub IndicateCannotCleanSecMsg()
    ErrorCode = 4400
    ErrorDescription = siGlobs.objI11N.GetMsg(60048)
  End Sub
#End Region ' Dash Login dashlogin

#Region "Process XML Request"
  ' Handle XML requests that are pre-auth.  That is they are not equipped with a session cookie.
  Public Function ProcessPreAuthXMLRequest(ByVal CallingPage As String, ByVal RequestLang As String) As Boolean

    ' Transaction names match in any casing. Each handled branch replaces objXMLDoc with a fresh
    ' reply.
    Select Case siGlobs.Transaction.ToLower
      Case "wakeup"
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------- " & CallingPage & " called for wakeup.  DSN=" & siGlobs.TheDSN)
        ErrorCode = 0
        ' The wakeup reply includes the DSN in its description.
        ErrorDescription = "Woke up OK.  DSN=" & siGlobs.TheDSN
        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
        ProcessPreAuthXMLRequest = True

      Case "liccheckgw"
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------- " & CallingPage & " called for Gateway licence check")
        ErrorCode = 0
        ErrorDescription = String.Empty
        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)

        ' Create a new payload node.
        Dim pHelper As XmlElement = objXMLDoc.CreateElement("Payload")
        ' InnerXml parses the licence string as markup, so it must be well-formed XML. The
        ' banner below uses InnerText, which escapes its content.
        pHelper.InnerXml = siGlobs.objEngine.sysEngine.SysCheckLicenseGw()
        objXMLDoc.DocumentElement.AppendChild(pHelper)
        ProcessPreAuthXMLRequest = True

      Case "sitegetsecbanner"  ' get the site(Default Org) security banner for the pre logon screen
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------- " & CallingPage & " called for site security banner.")
        ErrorCode = 0
        ErrorDescription = ""
        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)

        Dim pHelper As XmlElement = objXMLDoc.CreateElement("Payload")
        ' Arg01 values that IsNumeric accepts are converted by CInt. For example, "1.5" becomes
        ' 2. Any non-numeric value asks for organisation 0.
        If IsNumeric(siGlobs.Arg01) Then
          pHelper.InnerText = siGlobs.objEngine.orgEngine.InstGetDefaultInstSecInfo(CInt(siGlobs.Arg01))
        Else
          pHelper.InnerText = siGlobs.objEngine.orgEngine.InstGetDefaultInstSecInfo(0)
        End If
        objXMLDoc.DocumentElement.AppendChild(pHelper)
        ProcessPreAuthXMLRequest = True

      Case "sitegetorginfo"  ' provide the "public" org info for a given org, or the Default org if blank  
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------ " & CallingPage & " called for site org info.")
        ErrorCode = 0
        ErrorDescription = ""
        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)

        Dim pHelper As XmlElement = objXMLDoc.CreateElement("Payload")

        ' the id of the "target" org if specified, else default one if an empty string
        Dim TargetID As String
        TargetID = siGlobs.Arg01

        ' handle the case where we are passed a host name not an org ID
        Dim hostnameOrID As String
        hostnameOrID = siGlobs.Arg02
        ' Arg01 takes precedence. The host name in Arg02 is used only when no organisation id
        ' was given.
        If TargetID = String.Empty And hostnameOrID <> String.Empty Then
          TargetID = siGlobs.objEngine.orgEngine.InstGetIDFromHostname(hostnameOrID)
        End If

        pHelper.AppendChild(siGlobs.objEngine.orgEngine.InstGetInstPublicInfoXML(TargetID, objXMLDoc, RequestLang))
        objXMLDoc.DocumentElement.AppendChild(pHelper)
        ProcessPreAuthXMLRequest = True

      Case "instgetsamlsignoninfo"  ' provide the SAML sign on entities list for an org
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------ " & CallingPage & " called for org SAML signon info.")
        ' we get the target org id from the ajax call
        ' or from the cookie
        ' if we do not have it, then this is considered an error
        Dim TargetID As String

        ' pass in the target org id from the cookie if not supplied in arg01 

        TargetID = siGlobs.Arg01
        If String.IsNullOrEmpty(TargetID) Then
          TargetID = siGlobs.OrgID
        End If
        ' If neither Arg01 nor the cookie's OrgID holds an integer, Integer.Parse throws and no
        ' reply document is built.
        siGlobs.objUser.GetInstInfo(Integer.Parse(TargetID), False)
        objXMLDoc = MakeXMLReplySkeleton(0, String.Empty)
        ' Create a new payload node.
        Dim pHelper As XmlElement = objXMLDoc.CreateElement("Payload")
        pHelper.AppendChild(siGlobs.objEngine.orgEngine.InstGetSAMLEntitiesXML(True, True, objXMLDoc))  ' only display if enabled 
        objXMLDoc.DocumentElement.AppendChild(pHelper)
        ProcessPreAuthXMLRequest = True

      Case "passchangerequest" ' Add request 
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------ " & CallingPage & " called for password change request.")
        ' Must set the InstID
        Integer.TryParse(siGlobs.OrgID, siGlobs.objUser.InstID)
        siGlobs.objEngine.userEngine.UserProcessPassChangeRequest(siGlobs.LoginName, siGlobs.Arg01) ' That's parameter 1
        ' The reply always carries code 0, whatever UserProcessPassChangeRequest did.
        objXMLDoc = MakeXMLReplySkeleton(0, String.Empty)
        ProcessPreAuthXMLRequest = True
      Case Else
        ' False tells the caller this transaction is not a pre-auth one, and objXMLDoc is left
        ' as it was.
        Return False
    End Select
  End Function
#End Region ' Process XML Request    

#Region "Helper functions"
  Private Function FixUndefinedArg(ByVal Arg As String) As Object
    ' "undefined" in any casing becomes an empty string. Other values pass through unchanged.
    Return IIf(Arg.ToLower() = "undefined", "", Arg)
  End Function

#End Region ' Helper functions

#Region "Configuration"
  Public Function Version() As String
    Return ".NET version 0.2.0.0"
  End Function
#End Region ' Configuration

End Class
