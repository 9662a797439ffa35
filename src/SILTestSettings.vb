' Runs an administrator's connection test against an external LDAP, RADIUS or Syslog server and
' returns a complete HTML page describing the outcome. ReturnTestResultsHTML is the single entry
' point: it sets up SILGlobals from the request, checks the session user, admin rights and CSRF
' token, then copies request arguments into private fields and dispatches on the transaction and
' test type. Each test method reads those fields, builds a plain-text report and returns it, and
' AddHTMLFramework escapes the fields and report and wraps them in markup. Masked password and
' secret values are swapped for decrypted values read from the AuthSources table before a test
' runs.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.Net.Syslog
Imports System.IO
Imports ValvoVex.DMZ.Application.Contracts.Resources

''' <summary>
''' Holds one test's inputs between ReturnTestResultsHTML and the helper methods, so the helpers
''' take no parameters and rely on the fields being set before they run.
''' </summary>
Public Class SILTestSettings
    ''' <summary>
    ''' Set to 2020 or 2050 by the pre-test checks; any nonzero value skips the test and makes
    ''' AddHTMLFramework render the error block instead of results.
    ''' </summary>
    Public ErrorCode As Integer = 0 'Will always be zero unless there is a problem
    ''' <summary>
    ''' Localized text shown, escaped, in the error block; a later check overwrites an earlier one,
    ''' so only the last failure found is reported.
    ''' </summary>
    Public ErrorDescription As String
    ''' <summary>
    ''' Created afresh in ReturnTestResultsHTML; every other method dereferences it, so none of them
    ''' may run before that method.
    ''' </summary>
    Dim siGlobs As SILGlobals
    ''' <summary>
    ''' Lowercased Arg01; it chooses both the test to run and, in AddHTMLFramework, the page layout,
    ''' so the two Select Case lists must use matching strings.
    ''' </summary>
    Private testType As String
    Private server As String
    Private loginString As String
    ''' <summary>
    ''' Raw password from Arg04 or from the database; AddHTMLFramework never prints it, only whether
    ''' it is empty.
    ''' </summary>
    Private loginPass As String
    ''' <summary>
    ''' Only ever inserted into SQL through SafeSourceID.
    ''' </summary>
    Private sourceID As String
    Private sourceType As String
    Private ldapUserClass As String
    Private ldapUsernameField As String
    ''' <summary>
    ''' Kept as text; forced to "0" when empty or rejected by isValidValueInRange, so the CInt in
    ''' SimpleRADIUS_TestConnect receives a number.
    ''' </summary>
    Private radiusPort As String
    Private radiusSecret As String
    Private ldapUserLoginTemplate As String
    ''' <summary>
    ''' Syslog settings from Arg02 to Arg04; port and facility default to 514 and 11 when empty and
    ''' are converted with CInt in Syslog_TestConnect.
    ''' </summary>
    Private sysloghost As String
    Private syslogport As String
    Private syslogfacility As String

    ''' <summary>
    ''' Runs the whole request: setup, identity and permission checks, CSRF check, test dispatch,
    ''' cleanup, then HTML wrapping. A page is returned on every path, even when an error code is
    ''' set or the transaction is unknown, in which case the results area is empty. Request,
    ''' response and session are handed on to SILGlobals.
    ''' </summary>
    Public Function ReturnTestResultsHTML(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmPage As Page) As String
        'engineParam set:
        'arg01=[testType]
        'arg02=[server]
        'arg03=[authRef] actually binds to txtLDAPAdminLogin
        'arg04=[authPass] actually binds to txtLDAPAdminPassword
        'arg05=[sourceID] Id of auth source being edited
        'arg06=[sourceType] Type of auth source (primary/backup)
        'arg07=[authMacro1]
        'arg08=[authMacro2] actually binds to txtUsernameField
        'arg09=[authMacro3] actually binds to txtRadiusPort
        'arg10=[authMacro4] actually binds to txtRadiusSecret
        'arg11=[authMacro5] actually binds to txtUserClass
        Dim sMethod As String = String.Empty
        Dim sVersion As String = String.Empty
        Dim sPlatform As String = String.Empty
        Dim sBits As String = String.Empty
        Dim iniFunctionName As String = String.Empty


        ' Prefix for debug log lines written by this method.
        iniFunctionName = "SILTestSettings:Main:"

        'Allocate a new SILGlobals
        siGlobs = New SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession) 'MUST be called prior to InitVariables!!

        'Populate request fields
        siGlobs.InitVariables(True) 'ok to call multiple times

        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- testsettings.aspx starting ------------------------")

        ' Parses the transaction, Arg01 to Arg11, the login name and the incoming CSRF token;
        ' passing False leaves token checking to the explicit comparison further down.
        siGlobs.GetIncomingVariables(False)   ' 20060721 do not validate CT yet
        ' An empty username means no logged-in session; the check below then sets error 2050.
        Dim sUsername As String = siGlobs.objSession.GetValue("MyUsername")

        'In case we're at the login screen
        If sUsername = "" Then
            ' If the cookie is missing or not an integer, the exception is swallowed and
            ' institution 0 is used.
            Dim instID As Integer = 0
            Try
                instID = Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
            Catch
            End Try
            ' Acts as an anonymous user of the cookie's institution; this only sets context, since
            ' the empty username still fails the check below and blocks the test.
            siGlobs.objUser.ActAsAnonymousInInst(instID)
        End If

        siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), sMethod, sVersion, sPlatform, sBits, False)

        Dim debugPrefix As String = ""
        ' For username bob this reads SILTestSettings:Main:Filling In User Object for Username
        ' 'bob':
        debugPrefix = "" & iniFunctionName & "Filling In User Object for Username '" & sUsername & "':"
        If Trim(sUsername) <> "" Then
            ' Only a return value of 40 from fillInfo is treated as a successful lookup; anything
            ' else sets error 2050.
            If siGlobs.objUser.fillInfo(sUsername, False, "", False) = 40 Then
                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "" & debugPrefix & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & siGlobs.objUser.InstID)
                ' Tests require org-admin rights or higher; lower roles get error 2020 and the
                ' test is skipped.
                If Not siGlobs.objUser.IsOrgAdminOrHigher() Then
                    'Access denied.
                    Me.ErrorCode = 2020
                    Me.ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                    siGlobs.objDebug.Log(DebugLevels.dlComments, "" & iniFunctionName & ": Access denied; administrator permissions required")
                End If
            Else
                'error condition is set in following error message
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(42000)
                Me.ErrorCode = 2050
                siGlobs.objDebug.Log(DebugLevels.dlWarning, "" & debugPrefix & "ERROR: " & Me.ErrorDescription)
            End If
        Else
            ' No session username gives error 2050 with its own message, so anonymous callers
            ' never reach a test.
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(42001)
            Me.ErrorCode = 2050
        End If

        'CSRF garbage control
        If siGlobs.objUtility.GetCT() <> siGlobs.CsrfTokenIncoming Then
            ' This check runs even after an earlier failure, so a bad token replaces any earlier
            ' ErrorDescription with message 20271.
            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "SILTestSettings: Invalid CsrfToken value; will not run the transaction.")
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(20271)
            Me.ErrorCode = 2050
        End If

        ' Stays empty when no test runs, for example for an unknown transaction or test type.
        Dim outputString As String = String.Empty
        ' Every check above must leave ErrorCode at zero for any network test to run.
        If Me.ErrorCode = 0 Then
            Select Case siGlobs.Transaction
                Case "testextauth" 'Authentication test
                    ' Arg01 is lowercased, so test type matching ignores case.
                    testType = LCase(siGlobs.Arg01)
                    ' Server, login, password and user class are un-escaped so the clients get
                    ' literal values; AddHTMLFramework escapes them again for output.
                    server = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg02)
                    loginString = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg03)
                    loginPass = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg04)
                    sourceID = siGlobs.Arg05
                    sourceType = LCase(siGlobs.Arg06)
                    ldapUserClass = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg07)
                    ' Arg08 to Arg11 go to the clients as received, without un-escaping.
                    ldapUsernameField = siGlobs.Arg08
                    radiusPort = siGlobs.Arg09
                    radiusSecret = siGlobs.Arg10
                    ldapUserLoginTemplate = siGlobs.Arg11

                    ' An empty port, or one rejected by the 1 to 65536 range check, becomes "0",
                    ' which CInt later turns into port 0.
                    If (radiusPort = "") OrElse (Not siGlobs.objUtility.isValidValueInRange(radiusPort, 1, 65536)) Then radiusPort = "0"

                    'Get actual password to use, not the placeholder string
                    If loginPass = "XXXXXXXXXX" Then
                        ' The mask means the stored value is wanted: GetPassword looks it up by
                        ' sourceID and sourceType and decrypts it.
                        loginPass = GetPassword()
                    End If

                    'Get actual secret to use, not the placeholder string
                    If radiusSecret = "XXXXXXXXXX" Then
                        ' Same handling as the password, through GetSecret; the stored secret is
                        ' decrypted but, unlike the password, not un-escaped.
                        radiusSecret = GetSecret()
                    End If

                    'Run the appropriate test based on test type
                    Select Case testType
                        ' The four auth tests; any other test type runs nothing, leaving
                        ' outputString empty and the page showing the unknown-type heading.
                        Case "simpleldap_connect"
                            outputString = SimpleLDAP_TestConnect()
                        Case "simpleradius_connect"
                            outputString = SimpleRADIUS_TestConnect()
                        Case "advldap_connect"
                            outputString = AdvLDAP_TestConnect()
                        Case "advldap_search"
                            outputString = AdvLDAP_TestSearch()
                        Case Else
                    End Select


                ' The Syslog test uses only Arg01 to Arg04; the auth fields stay unset.
                Case "testsyslog" 'SYSLOG Connection test
                    testType = LCase(siGlobs.Arg01)
                    sysloghost = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg02)
                    syslogport = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg03)
                    syslogfacility = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg04)

                    'If the port is empty, set to the syslog default
                    If syslogport = "" Then syslogport = "514"

                    'If the facility is empty, set it to the syslog default
                    If syslogfacility = "" Then syslogfacility = "11"

                    ' Runs whatever testType holds, but AddHTMLFramework shows the Syslog layout
                    ' only when testType is "syslog_connect".
                    outputString = Syslog_TestConnect()

            End Select
        End If

        ' Called on every path, whether or not a test ran.
        siGlobs.CleanupVariables()

        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "testsettings.aspx finished")

        ' The caller writes this string straight to the response.
        Return AddHTMLFramework(outputString)
    End Function
    ''' <summary>
    ''' Builds the results page. All user-supplied fields and the test report go through XHTMLClean
    ''' before being placed in markup. The header block depends on testType, and ErrorCode decides
    ''' between results and the error block.
    ''' </summary>
    Private Function AddHTMLFramework(ByVal content As String) As String
        Dim retStr As String = String.Empty
        'Standard output html for header of page
        server = siGlobs.objUtility.XHTMLClean(server, True)
        loginString = siGlobs.objUtility.XHTMLClean(loginString, True)
        ldapUserClass = siGlobs.objUtility.XHTMLClean(ldapUserClass, True)
        ldapUsernameField = siGlobs.objUtility.XHTMLClean(ldapUsernameField, True)
        ldapUserLoginTemplate = siGlobs.objUtility.XHTMLClean(ldapUserLoginTemplate, True)
        sysloghost = siGlobs.objUtility.XHTMLClean(sysloghost, True)
        syslogport = siGlobs.objUtility.XHTMLClean(syslogport, True)
        syslogfacility = siGlobs.objUtility.XHTMLClean(syslogfacility, True)
        ' The report is escaped too, because it carries server diagnostics and exception messages.
        content = siGlobs.objUtility.XHTMLClean(content, True)

        ' With an error set, the page has no head or stylesheet, only the error heading, code and
        ' escaped description.
        If Me.ErrorCode = 0 Then
            Select Case testType
                Case "simpleldap_connect"
                    ' The stylesheet name comes from the user's institution; RemoveQuotes is
                    ' applied because the name sits inside a single-quoted href.
                    retStr = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" & siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) & "'/></head>"
                    retStr = retStr & "<body>"
                    retStr = retStr & "<div class='textbig'>LDAP Connection Test Results</div>"
                    retStr = retStr & "<div class='texttiny'><b>Method</b>=Authentication Only</div>"
                    retStr = retStr & "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>Login</b>=" & loginString & "</div>"
                    ' Only whether a password was supplied is shown, never its value.
                    retStr = retStr & "<div class='texttiny'><b>Password</b>="
                    If loginPass = "" Then
                        retStr = retStr & "No</div>"
                    Else
                        retStr = retStr & "Yes</div>"
                    End If
                    retStr = retStr & "<hr/>"
                    retStr = retStr & "<pre>" & content & "</pre>"
                Case "simpleradius_connect"
                    retStr = "<html><head><title>RADIUS Test Results</title><link rel='stylesheet' type='text/css' href='templates/" & siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) & "'/></head>"
                    retStr = retStr & "<body>"
                    retStr = retStr & "<div class='textbig'>RADIUS Connection Test Results</div>"
                    retStr = retStr & "<div class='texttiny'><b>Method</b>=Authentication Only</div>"
                    retStr = retStr & "<div class='texttiny'><b>Host</b>=" & server & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>Port</b>=" & radiusPort & "</div>"
                    ' RADIUS shows the tester's login name rather than loginString, matching the
                    ' account SimpleRADIUS_TestConnect authenticates.
                    retStr = retStr & "<div class='texttiny'><b>Login</b>=" & siGlobs.objUtility.XHTMLClean(siGlobs.LoginName, True) & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>Password</b>="
                    If loginPass = "" Then
                        retStr = retStr & "No</div>"
                    Else
                        retStr = retStr & "Yes</div>"
                    End If
                    retStr = retStr & "<hr/>"
                    retStr = retStr & "<pre>" & content & "</pre>"
                Case "advldap_connect"
                    retStr = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" & siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) & "'/></head>"
                    retStr = retStr & "<body>"
                    retStr = retStr & "<div class='textbig'>LDAP Connection Test Results</div>"
                    retStr = retStr & "<div class='texttiny'><b>Method</b>=Lookup + Authentication</div>"
                    retStr = retStr & "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>AdminLogin</b>=" & loginString & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>AdminPassword</b>="
                    If loginPass = "" Then
                        retStr = retStr & "No</div>"
                    Else
                        retStr = retStr & "Yes</div>"
                    End If
                    retStr = retStr & "<hr/>"
                    retStr = retStr & "<pre>" & content & "</pre>"
                Case "advldap_search"
                    retStr = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" & siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) & "'/></head>"
                    retStr = retStr & "<body>"
                    retStr = retStr & "<div class='textbig'>LDAP Search Test Results</div>"
                    retStr = retStr & "<div class='texttiny'><b>Method</b>=Lookup + Authentication</div>"
                    retStr = retStr & "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>AdminLogin</b>=" & loginString & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>AdminPassword</b>="
                    If loginPass = "" Then
                        retStr = retStr & "No</div>"
                    Else
                        retStr = retStr & "Yes</div>"
                    End If
                    ' The search layout adds the user class, username field and login template
                    ' that drive the search.
                    retStr = retStr & "<div class='texttiny'><b>UserClass</b>=" & ldapUserClass & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>UsernameField</b>=" & ldapUsernameField & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>User Login Template</b>=" & ldapUserLoginTemplate & "</div>"
                    retStr = retStr & "<hr/>"
                    retStr = retStr & "<pre>" & content & "</pre>"
                ' Reached only when a testsyslog request carries "syslog_connect" in Arg01.
                Case "syslog_connect"
                    retStr = "<html><head><title>Syslog Test Results</title><link rel='stylesheet' type='text/css' href='templates/" & siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) & "'/></head>"
                    retStr = retStr & "<body>"
                    retStr = retStr & "<div class='textbig'>Syslog Connect Test Results</div>"
                    retStr = retStr & "<div class='texttiny'><b>Host</b>=" & sysloghost & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>Port</b>=" & syslogport & "</div>"
                    retStr = retStr & "<div class='texttiny'><b>Facility</b>=" & syslogfacility & "</div>"
                    retStr = retStr & "<hr/>"
                    retStr = retStr & "<pre>" & content & "</pre>"
                Case Else
                    ' Also reached when no test ran because testType matched nothing.
                    retStr = retStr & "<div class='textbig'>Unknown LDAP Test Type</div>"

            End Select
        Else
            retStr = retStr & "<div class='textbig'><font color='#ff0000'>Error Encountered Before Test</font></div>"
            retStr = retStr & "<div class='textsmall'>Error Code: " & Me.ErrorCode & "</div>"
            retStr = retStr & "<div class='textsmall'>Error Description: " & siGlobs.objUtility.XHTMLClean(Me.ErrorDescription, True) & "</div>"

        End If

        ' The close link and closing tags are appended on every path; the link closes the browser
        ' window showing the page.
        retStr = retStr & "<hr/>"
        retStr = retStr & "<div align='center'><a href='javascript:window.close()'>Close Window</a></div>"
        retStr = retStr & "</body></html>"
        Return retStr

    End Function

    ''' <summary>
    ''' Binds with the admin credentials through LdapAdminClient.TestConnect. Success returns a
    ''' success note plus diagnostics; any exception returns the client's error message, the
    ''' exception text, collected errors and diagnostics. Either report is logged at dlMoreInfo
    ''' before returning.
    ''' </summary>
    Private Function AdvLDAP_TestConnect() As String
        Dim logMacroList As ArrayList = New ArrayList
        Dim retVal As String

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "Running advanced LDAP connect test")
        Dim ldapClient As ValvoVex.Net.Ldap.LdapAdminClient = New ValvoVex.Net.Ldap.LdapAdminClient(server, loginString, loginPass)
        ' The username field is the only macro handed to the client.
        logMacroList.Add(ldapUsernameField)

        ldapClient.MacroList = logMacroList

        Try
            ldapClient.TestConnect()
            retVal = "Test Successful" & vbNewLine & vbNewLine
            retVal = retVal & "Be sure to save your authentication source settings if you have not already." & vbNewLine & vbNewLine
            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        Catch ex As Exception
            retVal = "Test Failed: " & ldapClient.ErrorMessage & vbNewLine & vbNewLine
            retVal = retVal & "Exception message" & vbNewLine
            retVal = retVal & "-----------------" & vbNewLine
            retVal = retVal & ex.Message & vbNewLine & vbNewLine
            retVal = retVal & "Errors reported" & vbNewLine
            retVal = retVal & "---------------" & vbNewLine
            retVal = retVal & ldapClient.ErrorMessages & vbNewLine & vbNewLine
            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        End Try

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Binds with admin credentials, searches for a user of ldapUserClass through
    ''' ldapUsernameField, then fills the login template from the found attributes to show the
    ''' derived login string. Success has three forms: a derived string, an empty derivation, or no
    ''' user found.
    ''' </summary>
    Private Function AdvLDAP_TestSearch() As String
        Dim retVal As String = ""
        Dim logString As String
        Dim siltable As Hashtable

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "Running advanced LDAP search test")
        Dim ldapClient As ValvoVex.Net.Ldap.LdapAdminClient = New ValvoVex.Net.Ldap.LdapAdminClient(server, loginString, loginPass)
        ldapClient.UserObjClass = ldapUserClass
        ldapClient.UsernameField = ldapUsernameField

        'Get the list of macros for logging
        ldapClient.MacroList = siGlobs.objUtility.GetMacroList(ldapUserLoginTemplate & "[" & ldapUsernameField & "]")

        Try
            'Go see if we can find this user in the repository
            siltable = ldapClient.SearchForUserAll()

            ' Nothing means the search ran without an exception but matched no user.
            If Not siltable Is Nothing Then
                'We found a user. This means we have a username, but that username
                'may need to be mapped to a login string to send to the external
                'mail system. Try to do that now.
                logString = siGlobs.objUtility.ProcessMacros(ldapUserLoginTemplate, siltable, SILUtility.ProcessMacros_UseMask.USEMASK_fALL, False)

                ' An empty result means the template could not be filled from the found
                ' attributes.
                If logString <> "" Then
                    retVal = "Test Successful" & vbNewLine & vbNewLine
                    ' The username is shown by expanding a single macro literally; with field uid
                    ' this expands [uid] against the found attributes.
                    retVal = retVal & "Found username '" & siGlobs.objUtility.ProcessMacros("[" & ldapUsernameField & "]", siltable, SILUtility.ProcessMacros_UseMask.USEMASK_fLITERAL, False) & "'" & vbNewLine
                    retVal = retVal & "Derived login string '" & logString & "'" & vbNewLine & vbNewLine
                    retVal = retVal & "Be sure to save your authentication source settings if you have not already." & vbNewLine & vbNewLine
                Else
                    retVal = "Test Successful but unable to derive login string from User Login Template" & vbNewLine & vbNewLine
                End If
            Else
                retVal = "Test Successful but found no results" & vbNewLine & vbNewLine
            End If

            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        Catch ex As Exception
            ' Appends instead of replacing; retVal is empty here unless the exception came after a
            ' success line was already built.
            retVal = retVal & "Test Failed: " & ldapClient.ErrorMessage & vbNewLine & vbNewLine
            retVal = retVal & "Exception message" & vbNewLine
            retVal = retVal & "-----------------" & vbNewLine
            retVal = retVal & ex.Message & vbNewLine & vbNewLine
            retVal = retVal & "Errors reported" & vbNewLine
            retVal = retVal & "---------------" & vbNewLine
            retVal = retVal & ldapClient.ErrorMessages & vbNewLine & vbNewLine
            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        End Try

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Tries a bind as the tester's own login name and password against server; loginString goes to
    ''' LdapClient with forward slashes turned into backslashes, so a/b becomes a\b. A false
    ''' IsAuthenticated result and an exception give different reports, both with diagnostics.
    ''' </summary>
    Private Function SimpleLDAP_TestConnect() As String
        Dim retVal As String
        Dim ldapClient As ValvoVex.Net.Ldap.LdapClient = New ValvoVex.Net.Ldap.LdapClient(server, Replace(loginString, "/", "\"))

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "Running simple LDAP connect test")
        Try
            Dim auth As Boolean
            If ldapClient.IsAuthenticated(siGlobs.LoginName, loginPass, auth) Then
                retVal = "Test Successful" & vbNewLine & vbNewLine
                retVal = retVal & "Be sure to save your authentication source settings if you have not already." & vbNewLine & vbNewLine
            Else
                retVal = "Connection successful, but unable to authenticate user" & vbNewLine & vbNewLine
                retVal = retVal & "Errors reported" & vbNewLine
                retVal = retVal & "---------------" & vbNewLine
                retVal = retVal & ldapClient.ErrorMessages & vbNewLine & vbNewLine
            End If
            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        Catch ex As Exception
            retVal = "Test Failed: " & ldapClient.ErrorMessage & vbNewLine & vbNewLine
            retVal = retVal & "Exception message" & vbNewLine
            retVal = retVal & "-----------------" & vbNewLine
            retVal = retVal & ex.Message & vbNewLine & vbNewLine
            retVal = retVal & "Errors reported" & vbNewLine
            retVal = retVal & "---------------" & vbNewLine
            retVal = retVal & ldapClient.ErrorMessages & vbNewLine & vbNewLine
            retVal = retVal & "Diagnostic messages" & vbNewLine
            retVal = retVal & "-------------------" & vbNewLine
            retVal = retVal & ldapClient.DiagnosticMessages
        End Try

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Sends one RADIUS authentication for the tester's login name and password to server on
    ''' radiusPort with radiusSecret; a port of "0" from the earlier range check is still passed to
    ''' the client.
    ''' </summary>
    Private Function SimpleRADIUS_TestConnect() As String
        Dim retVal As String
        ' The client only keeps what it is given; AuthenticateUser's failures become a "Test
        ' Failed" message, and that message carries only ex.Message with no client diagnostics.
        Dim rClient As ValvoVex.Net.Radius.RadiusClient = New ValvoVex.Net.Radius.RadiusClient(server, CInt(radiusPort), radiusSecret)

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "Running simple RADIUS connect test")
        Try
            Dim auth As Boolean
            If rClient.AuthenticateUser(siGlobs.LoginName, loginPass, auth) Then
                retVal = "Test Successful" & vbNewLine & vbNewLine
                retVal = retVal & "Be sure to save your authentication source settings if you have not already."
            Else
                retVal = "Connection successful, but authentication failed" & vbNewLine & vbNewLine
            End If
        Catch ex As Exception
            retVal = "Test Failed: " & ex.Message
        End Try

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Examples: 17 or src_a come back unchanged and Nothing passes through; a value containing a
    ''' quote or space becomes "".
    ''' </summary>
    Private Function SafeSourceID() As String
        'Only plain identifiers may go into the query text
        If sourceID Is Nothing OrElse Regex.IsMatch(sourceID, "^[A-Za-z0-9_-]*$") Then Return sourceID
        Return ""
    End Function

    ''' <summary>
    ''' Reads the stored admin password for the edited source, choosing the primary or backup column
    ''' by sourceType, decrypts it by the user's institution ID and un-escapes it. If sourceType is
    ''' neither value, the query text stays empty and is still passed to GetValue.
    ''' </summary>
    Private Function GetPassword() As String
        Dim retVal As String
        Dim tempString As String = String.Empty

        Select Case sourceType
            Case "primary"
                tempString = "SELECT PrimaryAdminPassword AS MyPass FROM AuthSources WHERE ID='" & SafeSourceID() & "';"
            Case "backup"
                tempString = "SELECT BackupAdminPassword AS MyPass FROM AuthSources WHERE ID='" & SafeSourceID() & "';"
        End Select
        retVal = siGlobs.objWrap.GetValue(tempString, "MyPass")

        Return siGlobs.objUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(retVal, siGlobs.objUser.InstID, Nothing))

    End Function
    ''' <summary>
    ''' Same lookup as GetPassword for the RADIUS secret columns, but the decrypted value is
    ''' returned without XHTMLUnClean.
    ''' </summary>
    Private Function GetSecret() As String
        Dim retVal As String
        Dim tempString As String = String.Empty

        Select Case sourceType
            Case "primary"
                tempString = "SELECT PrimarySecret AS MySecret FROM AuthSources WHERE ID='" & SafeSourceID() & "';"
            Case "backup"
                tempString = "SELECT BackupSecret AS MySecret FROM AuthSources WHERE ID='" & SafeSourceID() & "';"
        End Select
        retVal = siGlobs.objWrap.GetValue(tempString, "MySecret")

        Return siGlobs.objUtility.DBFieldDecryptByOrg(retVal, siGlobs.objUser.InstID, Nothing)

    End Function

    ''' <summary>
    ''' Builds a BSD syslog sender and sends one Info message describing the settings; the report
    ''' only says the message was sent and asks the admin to check the host. Construction failures
    ''' and send failures are reported with different texts.
    ''' </summary>
    Private Function Syslog_TestConnect() As String
        Dim retVal As String
        Dim sysSend As BsdSyslogSender

        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "Running SYSLOG connect test")
        Try
            ' CInt on a non-numeric port or facility, such as port abc, throws here and is
            ' reported as an initialization failure.
            sysSend = New BsdSyslogSender(sysloghost, CInt(syslogport), CType(CInt(syslogfacility), Facility), "ValvoVexDMZ_11.2.3.140")
        Catch ex As Exception
            retVal = "Test Failed: Unable to initialize connection to Syslog host: " & ex.Message
            Return retVal
        End Try

        If Not sysSend Is Nothing Then
            Try
                ' The facility appears by enum name and number; facility "11" shows as the
                ' Facility member whose value is 11, followed by (11).
                Dim logMessage As String = "This is a test message sent by ValvoVex Transfer using the following configuration: Host='" & sysloghost & "', Port='" & syslogport & "', Facility='" & System.Enum.GetName(GetType(ValvoVex.Net.Syslog.Facility), CInt(syslogfacility)) & " (" & syslogfacility & ")'"
                sysSend.SendMessage(Severity.Info, Date.Now(), logMessage)
                retVal = "A test message has been sent to the Syslog host '" & sysloghost & "'." & vbNewLine
                retVal = retVal & "You should check this host to verify that the message has been received." & vbNewLine
                retVal = retVal & "Be sure to save your Syslog settings if you have not done so already."
            Catch ex As Exception
                retVal = "Test Failed: Unable to send test Syslog message: " & ex.Message
            End Try
        Else
            retVal = "Test Failed: Syslog object was not instantiated properly"
        End If

        ' Only outcomes after a sender is built are logged; an initialization failure returns
        ' early with no log entry.
        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, retVal)
        Return retVal
    End Function


End Class
