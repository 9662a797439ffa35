Option Explicit On

Imports System.Security
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Xml
Imports System.Net.Dns
Imports System.Threading
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Compression


Partial Public Class SILMachine

  Public Sub MachineMain()

    Dim blnHandled As Boolean
    Dim XMLResult As String = String.Empty
    Dim StartCPU, TransCPU As Double

    Try
      ' Compute cpu usage before to decide whether to 
      '  write a debug line for this transaction:
      StartCPU = siGlobs.objSNIUtil.GetProcessCPUSecs()

      siGlobs.objUtility.SetCultureToEnglish()

      ' Turn incoming machine variables into class properties:
      siGlobs.GetIncomingMachineVariables()

      Dim Transaction As String = LCase(siGlobs.Transaction)

      ' If the XML contains a SessionID value, replace the current
      '  session with that one:
      If Transaction = "wakeup" Then
        ' Wakeup passes False to InitVariables and loads no saved arguments. Its CPU time is not
        ' logged below.
        siGlobs.InitVariables(False)
      Else
        siGlobs.InitVariables(True)
        siGlobs.LoadArgumentsFromSessionIfNeeded()
      End If

      ErrorCode = 0
      ErrorDescription = ""
      siGlobs.AspName = "Machine:"

      ' For later use when redirecting back to this page:
      Dim CallingURL As String = siGlobs.MyRequest.ServerVariables("PATH_INFO")
      ' LastIndexOf returns -1 when there is no "/", so the whole path is used. For example,
      ' "/x/machine.aspx" gives "machine.aspx".
      Dim CallingPage As String = CallingURL.Substring(CallingURL.LastIndexOf("/") + 1)
      siGlobs.objSession.SetValue("MyCallingPage", CallingPage)

      ' Used to detect when IP address changes in session:
      RemoteIP = siGlobs.objUser.IPAddress

      siGlobs.objUser.ComputeIpAddress()
      If Transaction = "signon" And siGlobs.InterfaceType() = ClassLib.SILSessionStub.DMZ_Interfaces.DMZ_Interface_FileTransfer Then
        siGlobs.objSession.SetValue("MyInstID", String.Empty)
      End If
      siGlobs.GetOrgID("")

      ' Set current user session language (before any I11N.GetMsg calls):
      Dim LangCode As String = siGlobs.GetLangCode()
      If LangCode <> String.Empty Then
        siGlobs.objI11N.SetLang(LangCode)
      End If

      siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "MachineMain: DMZInterface=" & CInt(siGlobs.InterfaceType()))
      Dim CurrentInterface As Integer
      Dim LogonInterface As Integer = -1
      ' These numbers are passed to sign-on as the interface: EnterpriseServer 4, AdminWebAPI 5,
      ' FileTransfer 3, anything else 1. LogonInterface stays -1 unless changed below.
      Select Case siGlobs.InterfaceType()
        Case ClassLib.SILSessionStub.DMZ_Interfaces.DMZ_Interface_EnterpriseServer
          CurrentInterface = 4
        Case ClassLib.SILSessionStub.DMZ_Interfaces.DMZ_Interface_AdminWebAPI
          CurrentInterface = 5
        Case ClassLib.SILSessionStub.DMZ_Interfaces.DMZ_Interface_FileTransfer
          CurrentInterface = 3
        Case Else
          CurrentInterface = 1
          If Transaction = "msgsavebody" Then LogonInterface = 0
      End Select

      ' *** Pre-signon actions (before user authentication) are handled here:
      If ProcessPreAuthXMLRequest(CallingPage, LangCode) Then

        ' If the session is now for Anonymous, abandon it immediately to protect
        '  against fixation attacks (ex: generate new session SessionID):
        If String.IsNullOrEmpty(siGlobs.objSession.GetValue("MyUsername")) Then
          ' The session is abandoned only when no username is stored in it.
          siGlobs.objSession.Abandon()
        End If

        blnHandled = True

      ElseIf Not InterfaceIsAllowed(CurrentInterface) Then
        ErrorCode = 2417
        ErrorDescription = siGlobs.objI11N.GetMsg(60039)
        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
        blnHandled = True
        ' The session is abandoned on rejection, so a refused interface keeps no session state.
        siGlobs.objSession.Abandon()

      Else
        siGlobs.objDebug.Log(DebugLevels.dlComments, "-------------------- " & CallingPage & " starting -------------")
        ' Multiline lets ^ match at the start of each raw header line, and $1 keeps the header
        ' name as sent. For example, "Cookie: a=b" is logged as "Cookie: (hidden)".
        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, CallingPage & " HTTP request headers:" & vbCrLf & _
          System.Text.RegularExpressions.Regex.Replace(siGlobs.MyRequest.ServerVariables("ALL_RAW"), "^(Cookie|Authorization):[^\r\n]*", "$1: (hidden)", _
            System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase))
        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "SessionID: " & siGlobs.objSession.SessionId)
        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "SessionUsername: " & siGlobs.objSession.GetValue("MyUsername"))

        ' *** Process IP address based checks:
        If InList(Transaction, New String() {"sshkeycheck", "clientcertcheck", "usercheck", "signonfailure"}) Then
          If Not siGlobs.objUser.IsIPLocal(siGlobs.MyRequest.ServerVariables("REMOTE_ADDR")) Then
            siGlobs.objDebug.Log(DebugLevels.dlWarning, "MachineMain: Attempted access by remote address: " & siGlobs.MyRequest.ServerVariables("REMOTE_ADDR"))
            ErrorCode = 2976
            ErrorDescription = siGlobs.objI11N.GetMsg(60032)
            objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
            blnHandled = True
          End If

          ' *** Process signon requests:
        ElseIf InList(Transaction, New String() {"signon", "samlsignon", "guestsignon"}) Then
          ' On FileTransfer, signon with Arg01 "FTP" is passed to sign-on as interface 2 instead
          ' of 3.
          If CurrentInterface = 3 And siGlobs.Arg01 = "FTP" Then CurrentInterface = 2

          Dim IsGuestLogonAttempt As Boolean = siGlobs.Transaction = "guestsignon"
          Dim GuestAccessCode As String = String.Empty
          Dim GuestPassword As String = String.Empty

          If IsGuestLogonAttempt Then
            ' Get Access Code and Password from Args:
            GuestAccessCode = siGlobs.Arg01
            GuestPassword = siGlobs.Arg02
          ElseIf siGlobs.Arg06 <> String.Empty Then
            ' If Arg06 is not blank, then Username should be the Email address and
            '  Arg06 should hold the PkgMsgID that it is used to access the package
            ' --> Guest Username is the email address
            '  --> We need to look up the Guest's Access Code rather than pass it in the header on the sign-in page
            '      because it is a long string that will not fit in the header
            If siGlobs.objUtility.isValidEmail(siGlobs.LoginName, False) Then
              ' Both conditions must hold for this to count as a guest logon: a valid email and a
              ' non-empty access code from the lookup. Otherwise this is an ordinary user logon
              ' with LoginName and Password.
              GuestAccessCode = siGlobs.objEngine.MsgEngine.MsgGetGuestAccessCodeFromEmailMsgID(siGlobs.LoginName, siGlobs.Arg06)
              If GuestAccessCode <> String.Empty Then
                ' This is a Guest login attempt
                IsGuestLogonAttempt = True
                GuestPassword = siGlobs.Password
              End If
            End If
          End If

          If IsGuestLogonAttempt Then
            ' *** Process Guest logon
            ' Switch dbsession to Guest user:
            Me.siGlobs.Transaction = "guestsignon"

            ' Get guest info from passed access code:
            Dim guestPackageInfo As New ClassLib.SILGuestPackageInfo(siGlobs)
            If guestPackageInfo.LoadPackageInfoFromAccessCode(GuestAccessCode) Then
              ' Add validated package information to session
              siGlobs.OrgID = guestPackageInfo.InstID
              siGlobs.objUser.InstID = CInt(siGlobs.OrgID)
              siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)
              If (siGlobs.objUser.IsGuestAllowedAtHost()) Then

                ' Guest failures at this step, at the host check and at the access code lookup all
                ' reply 2025 with message 60047, so the reply does not say which step failed. Only
                ' the audit records the distinct reason.
                If siGlobs.objEngine.MsgEngine.MsgMakeGuestFileValidationCode(GuestAccessCode, GuestPassword) = guestPackageInfo.ValidationCode Then
                  ' Audit successful guest login

                  siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.Security.GuestAccess, siGlobs.OrgID, String.Format("{0}:{1}", "Guest", guestPackageInfo.EmailAddr), "", "", guestPackageInfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 0, "", "", "", "", "", "", "", "", 0.0, "", "", "", "")

                  siGlobs.objUser.ActAsGuestInInst(CInt(siGlobs.OrgID), guestPackageInfo.EmailAddr, True)

                  ' Create UserSessions database entry for guest:
                  siGlobs.objUser.InsertSession("", GuestAccessCode, Nothing)
                  guestPackageInfo.SaveToSession()
                Else
                  ' Audit unsuccessful guest login
                  siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", guestPackageInfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 2025, "", "", "", "", "Incorrect password.", "", "", "", 0.0, "", "", "", "")
                  objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
                  blnHandled = True
                End If
              Else
                ' Audit unsuccessful guest login
                siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2976, "", "", "", "", siGlobs.objUser.ErrorDescription, "", "", "", 0.0, "", "", "", "")
                objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
                blnHandled = True
              End If
            Else
              ' Audit unsuccessful guest login
              siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2025, "", "", "", "", "Invalid package access code.", "", "", "", 0.0, "", "", "", "")
              objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
              blnHandled = True
            End If


          Else
            ' *** Process user logon

            ' Sometimes we're logged in via passwordchange.aspx, and need to attempt
            '  an account signon using the credentials stored in the object.
            Dim pwchangeAuth As IAuthenticator = Nothing
            ' A pending password change code takes precedence over a samlsignon request.
            If siGlobs.PasswordChangeCode <> "" Then

              pwchangeAuth = New PasswordChangeAuthenticator(siGlobs, siGlobs.OrgID, siGlobs.PasswordChangeCode)

            ElseIf Transaction = "samlsignon" Then
              Dim doc As XmlDocument = Nothing
              Try
                ' Arg01 holds base64-encoded compressed XML. Any exception while inflating it,
                ' resolving the institution, parsing OrgID as an integer or building the
                ' authenticator ends in reply 2850.
                doc = ValvoVex.DMZ.Core.Compression.Xml.InflateXmlDocumentFromBase64String(siGlobs.Arg01)
                ' Optional institution name:
                If Not String.IsNullOrEmpty(siGlobs.Arg02) Then
                  siGlobs.GetOrgID(siGlobs.Arg02)
                End If
                siGlobs.objUser.GetInstInfo(Integer.Parse(siGlobs.OrgID), False)
                pwchangeAuth = New SAMLAuthenticator(siGlobs, doc.DocumentElement, False)
              Catch ex As Exception
                siGlobs.objDebug.Log(DebugLevels.dlWarning, "Invalid SAML assertion XML in samlsignon transaction")
                siGlobs.objDebug.LogException(DebugLevels.dlWarning, ex)
                objXMLDoc = MakeXMLReplySkeleton(2850, "Invalid SAML assertion XML")
                blnHandled = True
              End Try
            End If

            ' On this path, blnHandled can only have been set by a failed SAML decode.
            If Not blnHandled Then
              Dim blnOkay As Boolean
              If pwchangeAuth Is Nothing Then
                blnOkay = siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, _
                                                                siGlobs.Password, _
                                                                False, _
                                                                siGlobs.OrgID, _
                                                                String.Empty, _
                                                                CurrentInterface, _
                                                                LogonInterface, _
                                                                "", _
                                                                False, _
                                                                False)
              Else
                blnOkay = siGlobs.objUser.SignonWithAuthenticator(pwchangeAuth, _
                                                                  False, _
                                                                  siGlobs.OrgID, _
                                                                  String.Empty, _
                                                                  CurrentInterface, _
                                                                  LogonInterface, _
                                                                  False, _
                                                                  False, _
                                                                  False)
              End If

              If blnOkay Then
                siGlobs.objSession.SetValue("MyUsername", siGlobs.objUser.Username)
                ' If we are in a PasswordChange session, then keep bugging the user for a new
                '  replacement password. (Some clients reload the signin page and would otherwise
                '  see that we are signed in and decide to reprompt the user for their current password)
                If siGlobs.PasswordChangeCode <> "" Then
                  siGlobs.objUser.MustChangePassword = 1
                  siGlobs.objSession.SetValue("MyMustChangePassword", "1")
                  siGlobs.objWrap.DoUpdateQuery("UPDATE users SET MustChangePassword=1 WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "'")
                End If
              Else
                If siGlobs.objUser.ErrorCode = 2415 Then
                  If Not siGlobs.objUtility.CurrentPageChecksClientCert(CallingPage) Then
                    '  We also check not-client-cert transactions for CERT_KEYSIZE & redirect
                    '
                    ' We are requiring a client certificate, and the client did not offer
                    '   a suitable client certificate. Save arguments and redirect
                    '   to a page that does require these args. Don't attempt reauth:
                    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "MachineMain: Redirecting to machinecc.aspx for client cert check")

                    ' MyInstID is saved before redirecting because a FileTransfer signon cleared
                    ' it earlier. Without it, machinecc.aspx would lose the institution.
                    siGlobs.objSession.SetValue("MyInstID", siGlobs.OrgID)
                    siGlobs.SaveArgumentsToSessionForRedirect(False)
                    siGlobs.CleanupVariables()
                    ' Response.Redirect ends the response by aborting the thread. Control goes to
                    ' the ThreadAbortException handler, so the password change cleanup further
                    ' down and the code after End Try never run on this path.
                    siGlobs.MyResponse.Redirect(CallingURL.Replace("machine.aspx", "machinecc.aspx"))
                  Else
                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                  End If
                  blnHandled = True
                ElseIf siGlobs.objUser.ErrorCode = 2974 Then
                  objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20005))
                  blnHandled = True
                ElseIf siGlobs.objUser.ErrorCode = 2027 Then
                  ' If the user's password needs to be changed, then password change requests
                  ' are disallowed for their institution. Return a special error message: 
                  If siGlobs.Arg11 = "newuser" AndAlso Not StrToBool(siGlobs.objWrap.GetValue("SELECT AllowPassChangeRequests FROM Institutions " & _
                                                                                              "Where ID='" & Replace(siGlobs.OrgID, "'", "''") & "';", "AllowPassChangeRequests")) Then
                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20249))
                  Else
                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20200))
                  End If
                  blnHandled = True
                ElseIf siGlobs.objUser.ErrorCode = 2977 Then
                  'ErrorCode, ErrorDescription are set in objUser.SignonWithCredentials(..)
                  objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objUser.ErrorDescription)
                  blnHandled = True
                ElseIf siGlobs.objUtility.CurrentPageChecksClientCert(CallingPage) Then
                  objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                  blnHandled = True
                Else
                  objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(20006))
                  blnHandled = True
                End If
              End If

              ' If this was a PasswordChange session, remove it now that it's been used:
              If siGlobs.PasswordChangeCode <> "" Then
                siGlobs.objEngine.UserEngine.UserDeletePasswordChangeConfirmation(siGlobs.PasswordChangeCode)
              End If
            End If
          End If
        Else
          ' Not a name/password sign-in; may be an attempt to act as a logged-in user
          Dim NewLoginName As String = String.Empty
          Dim NewLoginInst As String = String.Empty
          Dim NewLoginAccessCode As String = String.Empty
          Dim NewLoginEmail As String = String.Empty
          Dim IsGuestAndAuthorizedThisSession As Boolean = False
          ' "Anonymous" or an empty result means no active session, and the request falls through
          ' to a credential sign-on.
          NewLoginName = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, NewLoginInst, NewLoginAccessCode)
          If NewLoginName <> "Anonymous" And NewLoginName <> "" Then
            siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "MachineMain: Found username in session! Username: " & _
              NewLoginName & " Session: " & siGlobs.objSession.SessionId)
            ' If the user is originating in is a File Transfer program (Outlook, FTP Drive), then
            '  we could be working with a user whose license will block signing on another published
            '  file share connection. Therefore, set LogonInterface to disable the check
            If CurrentInterface = 3 Then LogonInterface = 2

            ' *** We may be acting as a GUEST in an institution
            ' There are TWO different cases here:
            ' 1. Act as Guest in same Inst --> use InstID already in Session
            ' 2. Act as Guest in a different Inst --> use InstID from AccessCode in Session
            If NewLoginName = "Guest" Then

              ' Aquire InstID
              If InList(CurrentInterface, New Integer() {5, 1}) Then
                ' AdminWebAPI or Web interface
                If NewLoginInst = String.Empty Then
                  ' New Guest user is entering the same Inst as the current user
                  NewLoginInst = siGlobs.objSession.GetValue("MyInstID")
                  NewLoginEmail = siGlobs.objSession.GetValue("MyEmail")
                Else
                  ' New Guest user is entering a different Inst than the current inst
                  '  --> Verify AccessCode for the requested Inst
                  Dim guestPackageInfo As New ClassLib.SILGuestPackageInfo(siGlobs)
                  ' The access code must load and must belong to the institution the session
                  ' reports. Otherwise the reply is 2520.
                  If guestPackageInfo.LoadPackageInfoFromAccessCode(NewLoginAccessCode) AndAlso guestPackageInfo.InstID = NewLoginInst Then
                    ' Aquired EmailAddr from AccessCode
                    IsGuestAndAuthorizedThisSession = True
                    NewLoginEmail = guestPackageInfo.EmailAddr
                    guestPackageInfo.SaveToSession()
                  Else
                    siGlobs.objDebug.Log(DebugLevels.dlWarning, "machine: Invalid guest access code")
                    objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                    blnHandled = True
                  End If
                End If

                ' With no email, ActAsGuestInInst and UpdateSession are skipped.
                If NewLoginEmail <> String.Empty Then
                  siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "machine OK: Guest user in org " & NewLoginInst)
                  siGlobs.objUser.ActAsGuestInInst(CInt(NewLoginInst), NewLoginEmail, IsGuestAndAuthorizedThisSession)
                  siGlobs.objUser.UpdateSession()
                End If
              Else
                objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                blnHandled = True
              End If
            Else
              If Not siGlobs.objUser.ActAs(NewLoginName, "", CurrentInterface, LogonInterface) Then
                objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                blnHandled = True
              Else
                ' The IP address for the acting user comes from the session, not from this
                ' request.
                siGlobs.objUser.SetIPAddress(siGlobs.objSession.GetValue("MyIPAddress"))
                siGlobs.objUser.UpdateSession()
              End If
            End If
          ElseIf siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, siGlobs.Password, _
                False, siGlobs.OrgID, String.Empty, CurrentInterface, LogonInterface, siGlobs.Challenge, False, False) Then
            siGlobs.objSession.SetValue("MyUsername", siGlobs.objUser.Username)
          ElseIf siGlobs.objUser.ErrorCode = 2415 Then
            If Not siGlobs.objUtility.CurrentPageChecksClientCert(CallingPage) Then
              '  We also check not-client-cert transactions for CERT_KEYSIZE & redirect
              '
              '  We are requiring a client certificate, and the client did not offer
              '    a suitable client certificate. Save arguments and redirect
              '    to a page that does require these args. Don't attempt reauth:
              siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "MachineMain: Redirecting to machinecc.aspx for client cert check")
              siGlobs.SaveArgumentsToSessionForRedirect(False)
              siGlobs.CleanupVariables()
              siGlobs.MyResponse.Redirect(CallingURL.Replace("machine.aspx", "machinecc.aspx"))
            Else
              objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
            End If
            blnHandled = True
          ElseIf siGlobs.objUser.ErrorCode = 2974 Then
            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20005))
            blnHandled = True
          ElseIf siGlobs.objUser.ErrorCode = 2977 Then
            'ErrorCode, ErrorDescription are set in objUser.SignonWithCredentials(..)
            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objUser.ErrorDescription)
            blnHandled = True
          ElseIf siGlobs.objUtility.CurrentPageChecksClientCert(CallingPage) Then
            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
            blnHandled = True
          Else
            objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(20006))
            blnHandled = True
          End If
        End If ' Not GuestSignon, Not SignonWithCredentials
      End If

      ' *** Check cert keysize for authenticated transactions
      If Not siGlobs.objUser.IsIPLocal(siGlobs.MyRequest.ServerVariables("REMOTE_ADDR")) Then
        ' CERT_KEYSIZE is empty when no client certificate was used, so it becomes 0 and fails any
        ' InstMinCertKey above 0. This check runs even when blnHandled is already True, so a 4100
        ' reply replaces any earlier reply. Local addresses skip it. A non-numeric value makes
        ' CInt throw, which the general handler turns into code 100.
        CertKey = siGlobs.MyRequest.ServerVariables("CERT_KEYSIZE")
        If CertKey = "" Then CertKey = 0
        If CInt(CertKey) < siGlobs.objUser.InstMinCertKey Then
          siGlobs.objDebug.Log(DebugLevels.dlWarning, siGlobs.AspName & "CertKey Failed: Is " & CertKey & _
            ", Needed " & siGlobs.objUser.InstMinCertKey)
          ErrorCode = 4100
          ErrorDescription = siGlobs.objI11N.GetMsg(60024)
          objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
          blnHandled = True
        Else
          siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, siGlobs.AspName & "CertKey Okay: Is " & CertKey & _
            ", Needed " & siGlobs.objUser.InstMinCertKey)
        End If
      End If

      ' *** Check MustChangePassword condition:
      If Not blnHandled Then
        ' If current arg is not 'signon', 'signoff', 'folderlistshort', 'userchangepassword' or 'makerandompassword'
        ' then make sure user doesn't need to change password:
        If Not InList(siGlobs.Transaction, New String() {"signon", "signoff", "folderlistshort", "userchangepassword", "makerandompassword"}) Then
          If siGlobs.objUser.IsRequiredChangePassword() Then
            ' The database is written only when the flag is not already set. The 2020 reply is
            ' sent either way.
            If Not IntToBool(siGlobs.objUser.MustChangePassword) Then
              siGlobs.objUser.MustChangePassword = 1
              siGlobs.objSession.SetValue("MyMustChangePassword", "1")
              siGlobs.objWrap.DoUpdateQuery("UPDATE users SET MustChangePassword='1' WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "';")
            End If
            siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, siGlobs.AspName & "MustChangePassword TRUE")
            ErrorCode = 2020
            ErrorDescription = siGlobs.objI11N.GetMsg(60025)
            objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
            blnHandled = True
          End If
        End If
      End If

      ' *** Run machine args and produce the output XML string
      If Not blnHandled Then
        XMLResult = ProcessXMLRequest()
      Else
        ' Every branch that sets blnHandled must also set objXMLDoc. Otherwise OuterXml throws,
        ' and the reply becomes code 100.
        XMLResult = objXMLDoc.OuterXml
      End If

      siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "MachineMain: XMLOut length: " & XMLResult.Length)

      ' Only the first 250 characters of the reply are logged.
      If siGlobs.objDebug.GetDebug > DebugLevels.dlEveryCall Then siGlobs.objDebug.Log(DebugLevels.dlComments, "machine.aspx returning " & Left(XMLResult, 250))

      ' Log how much cpu time this transaction consumed so far:
      If "wakeup" <> Transaction Then
        TransCPU = siGlobs.objSNIUtil.GetProcessCPUSecs() - StartCPU
        siGlobs.objDebug.Log(DebugLevels.dlComments, "==machine.aspx trans " & siGlobs.Transaction & " took " & TransCPU & " CPU secs")
      End If

    Catch ex As ThreadAbortException
      ' The ASPX engine routinely aborts threads that are executing ASPX
      '   code seemingly for no reason.
      ' Make sure objdata is destroyed so SQL objects are cleaned up
      siGlobs.CleanupVariables()

    Catch ex As Exception
      ErrorCode = 100
      ' The exception message and stack trace go into the reply only when ShowSystemErrorMessages
      ' is "1".
      If siGlobs.ShowSystemErrorMessages = "1" Then
        ErrorDescription = ex.Message & ": " & ex.StackTrace
      Else
        ErrorDescription = "An exception has occurred."
      End If
      siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILMachine: Caught exception: " & ex.Message)
      siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILMachine: Exception stack trace: " & vbCrLf & ex.StackTrace)
      XMLResult = MakeEmptyXMLReply(ErrorCode, ErrorDescription)
    Finally
      Try
        ' The cookie is marked Secure only when a minimum key size is set and the response carries
        ' the session cookie. Errors here are only logged, so they cannot replace the reply.
        If siGlobs.objUser.InstMinCertKey > 0 AndAlso
           Array.IndexOf(siGlobs.MyResponse.Cookies.AllKeys, "ASP.NET_SessionId") >= 0 Then
          ' Mark the ASP.NET session cookie as Secure:
          siGlobs.MyResponse.Cookies("ASP.NET_SessionId").Secure = True
        End If
      Catch ex As Exception
        siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILMachine: Caught exception attempting to mark ASP.NET session cookie as Secure: " & ex.Message)
        siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILMachine: Exception stack trace: " & vbCrLf & ex.StackTrace)
      End Try
    End Try

    ' Make sure objdata is destroyed so SQL objects are cleaned up
    siGlobs.CleanupVariables()    ' Per-page variables cleanup (temp objects)

    ' The caller reads the reply from this field.
    _XMLResult = XMLResult

  End Sub
End Class
