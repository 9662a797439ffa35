Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

''' <summary>
''' Resolves the client certificate on the current request to a login name and organisation ID. It
''' tries up to five lookups in order: stored thumbprint, stored subject CN, subject CN or SAN
''' matched against users of institutions that trust the issuer, then LDAP auth sources. The first
''' lookup that yields one user wins. Results are left in the public fields and handed to the signon
''' transaction through session state.
''' </summary>
Public Class SILCertToUser

    Dim siGlobs As SILGlobals
    ''' <summary>
    ''' Differs from the class name, but it is only used as the prefix of FuncName in log messages.
    ''' </summary>
    Dim ClassName As String = "SILCert2User"

    ''' <summary>
    ''' Stays empty until a lookup stage finds exactly one user. At the end, Main uses whether it is
    ''' empty to choose between the signon redirect and the fallback page, so every stage must leave
    ''' it empty when it fails.
    ''' </summary>
    Public LoginName As String = String.Empty
    Public OrgID As String = String.Empty
    ''' <summary>
    ''' Stays 0 unless the gateway address check fails or the authsources query fails. In both cases
    ''' Main still runs the redirect logic at the end, with LoginName empty.
    ''' </summary>
    Public ErrorCode As Integer = 0
    Public ErrorDescription As String = String.Empty

    ''' <summary>
    ''' Assigned in Main before any lookup. GetRedirectUrl dereferences it, so it must not be called
    ''' before Main has set this field.
    ''' </summary>
    Public ClientCertWrapper As SILClientCert

    ''' <summary>
    ''' Each of the four database stages jumps to EndOfSearching on a single-row match. No rows, or
    ''' more than one row, is logged and control falls through to the next stage. siGlobs must be
    ''' initialised first because the logger and request objects used throughout come from it.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As SessionState.HttpSessionState, ByRef parmPage As UI.Page)
        Const ThisAspx As String = "certtouser.aspx"
        Dim FuncName As String = ClassName + ".Main"
        Dim UsedCertificate As Boolean = False
        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)

        ' Points the shared LogUtility logger at this request's debug object, so library code
        ' called below logs to the same place.
        LogUtility.Logger = siGlobs.objDebug

        siGlobs.InitVariables(True)

        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- " + ThisAspx + " starting ------------------------")
        ' The full raw header dump is written only at the verbose variable-dump level.
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisAspx + " HTTP request headers:" + vbCrLf + siGlobs.MyRequest.ServerVariables.Get("ALL_RAW"))

        ClientCertWrapper = SILUtility.MakeCertWrapperFromRequest(siGlobs.MyRequest)
        Dim ClientCert As HttpClientCertificate = parmRequest.ClientCertificate
        Dim SqlQuery As String
        Dim rstUser As ADORecordset = Nothing
        If ClientCertWrapper.IsPresent Then
            ' When the certificate arrived through a gateway, the request's source address must be
            ' trusted. Otherwise no lookup runs, ErrorCode is set, and LoginName stays empty, so
            ' the fallback page is chosen.
            If ClientCertWrapper.IsGateWayCertificatePresent AndAlso Not siGlobs.objUser.IsIPTrusted(0, parmRequest.UserHostAddress) Then
                ErrorDescription = "The Gateway IP address is not trusted"
                ErrorCode = 3202
                siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": " + ErrorDescription)
            Else
                Dim MyCert As X509Certificate2 = ClientCertWrapper.GetX509Certificate2()
                Dim certSubjectNoHeaders As String = MyCert.Subject
                ' This hash string is the key for the first lookup. It is also the value written
                ' into CertData when the CN or SAN stages register the certificate below.
                Dim CertHash As String = MyCert.GetCertHashString()
                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName + ": Got client cert from browser with hash string '" + CertHash + "' and subject '" + certSubjectNoHeaders + "'")

                ' Now look for matches in the client cert thumbprint table
                SqlQuery = "SELECT users.LoginName,certinfo.InstID " +
                                   "FROM certinfo LEFT JOIN institutions ON certinfo.InstID=institutions.ID LEFT JOIN users ON certinfo.Username=users.Username " +
                                   "WHERE institutions.AllowUsernameFromClientCert='1' " +
                                   "AND certinfo.CertType='" + "1" + "' " +
                                   "AND certinfo.DataType='" + "1" + "' " +
                                   "AND certinfo.CertData='" + SqlQuote(CertHash) + "'"
                ' Stage one looks for certinfo rows with CertType '1' and DataType '1' whose
                ' CertData equals the certificate hash. Only institutions with
                ' AllowUsernameFromClientCert '1' count. rstUser is passed by reference and is
                ' replaced by each query in turn.
                siGlobs.objWrap.DoReadQuery(SqlQuery, rstUser, True, True)
                If rstUser IsNot Nothing AndAlso Not rstUser.EOF Then
                    ' Only a single row is accepted. If the same hash is stored for two users, the
                    ' count is logged and the search moves on to the CN stage rather than picking
                    ' one.
                    If rstUser.RecordCount = 1 Then
                        LoginName = CStr(rstUser.Item("LoginName").Value)
                        OrgID = CStr(rstUser.Item("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found matching client cert thumbprint in database for user '" + LoginName + "', orgID '" + OrgID + "'")
                        ' here an user is found with matching thumbprint, don't try to log on using Username CN or SAN
                        GoTo EndOfSearching
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found " + rstUser.RecordCount.ToString() + " matching client cert thumbprints in database. Unable to determine single username from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": No matching client cert thumbprint found in database")
                End If

                ' Now look for matches in the client cert CN table
                SqlQuery = "SELECT users.LoginName,certinfo.InstID " +
                                   "FROM certinfo LEFT JOIN institutions ON certinfo.InstID=institutions.ID LEFT JOIN users ON certinfo.Username=users.Username " +
                                   "WHERE institutions.AllowUsernameFromClientCert='1' " +
                                   "AND certinfo.CertType='" + "1" + "' " +
                                   "AND certinfo.DataType='" + "2" + "' " +
                                   "AND certinfo.CertData='" + SqlQuote(siGlobs.objUtility.ExtractFieldFromCertSubject(certSubjectNoHeaders, "CN")) + "'"
                ' Stage two has the same shape as stage one, but uses DataType '2' and compares
                ' CertData with the CN taken from the certificate subject.
                siGlobs.objWrap.DoReadQuery(SqlQuery, rstUser, True, True)
                If rstUser IsNot Nothing AndAlso Not rstUser.EOF Then
                    If rstUser.RecordCount = 1 Then
                        LoginName = CStr(rstUser.Item("LoginName").Value)
                        OrgID = CStr(rstUser.Item("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found matching client cert CN in database for user '" + LoginName + "', orgID '" + OrgID + "'")
                        GoTo EndOfSearching
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found " + rstUser.RecordCount.ToString() + " matching client cert CNs in database. Unable to determine single username from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": No matching client cert CN found in database")
                End If

                ' First do a query to find out what user the certificate is associated with
                ' Do this in 2 steps as the certificated may be common among organizations

                ' Try to find CN from certificate in database when HTTPSingleSignOnField is set
                ' to CN (later called USERCERT)

                SqlQuery = "SELECT users.LoginName, users.Username, users.InstID FROM institutions" +
                    " LEFT JOIN users ON users.InstID = institutions.ID" +
                    " WHERE institutions.HTTPSingleSignOn='" + "1" + "'" +
                    " AND institutions.HTTPSingleSignOnField='1' AND users.Deleted = '0'AND users.LoginName='" +
                    SqlQuote(siGlobs.objUtility.ExtractFieldFromCertSubject(certSubjectNoHeaders, "CN")) +
                    "' AND institutions.ID IN (" +
                    "SELECT InstID FROM certinfo" +
                    " WHERE CertType='" + 2.ToString() + "'" +
                    " AND DataType='" + 2.ToString() + "'" +
                    " AND CertData='" + SqlQuote(siGlobs.objUtility.ExtractFieldFromCertSubject(MyCert.Issuer, "CN")) +
                    "');"

                ' Stage three needs two conditions. A non-deleted user's LoginName must equal the
                ' subject CN, in an institution with HTTPSingleSignOn '1' and
                ' HTTPSingleSignOnField '1'. That same institution must also hold a certinfo row
                ' with CertType '2' and DataType '2' whose data equals the issuer's CN. A matching
                ' user whose institution lacks the issuer row is not found.
                siGlobs.objWrap.DoReadQuery(SqlQuery, rstUser, True, True)
                If rstUser IsNot Nothing AndAlso Not rstUser.EOF Then
                    If rstUser.RecordCount = 1 Then
                        LoginName = CStr(rstUser.Item("LoginName").Value)
                        OrgID = CStr(rstUser.Item("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found username matching client cert CN in database: '" + LoginName + "', orgID '" + OrgID + "'")
                        ' certinfo rows are keyed by Username, not LoginName, so both are read
                        ' from the same row.
                        Dim Username As String = CStr(rstUser.Item("Username").Value)
                        ' now check if the certificate record is already in the database (not necesarilly for the same user!)
                        ' We don't check if it exists for this user, because we want to prevent the same certificate being registered with multiple users

                        If siGlobs.objWrap.DoReadQueryRow("SELECT ID FROM certinfo WHERE Username='" + SqlQuote(Username) + "' AND CertData='" + SqlQuote(CertHash) + "' AND DataType='" + 1.ToString() + "' AND CertType='" + 1.ToString() + "';", True) Is Nothing Then
                            ' Insert new record
                            Dim CertNewID As String = ""

                            ' This is reached only when no certinfo row pairs this username with
                            ' this hash. The row written below uses CertType '1' and DataType '1',
                            ' the same values stage one filters on. A later request with this
                            ' certificate can then resolve by thumbprint, provided the institution
                            ' allows usernames from client certs. MakeNewCertID fills CertNewID
                            ' through its ByRef argument.
                            siGlobs.objUtility.MakeNewCertID(CertNewID)
                            Dim CertINI As New DMLRecord(siGlobs, "certinfo")
                            CertINI.AddColumn("ID", CertNewID, False)
                            CertINI.AddColumn("Username", Username, False)
                            CertINI.AddColumn("InstID", OrgID, False)
                            CertINI.AddColumn("CertType", "1", False)
                            CertINI.AddColumn("DataType", "1", False)
                            ' The timestamp is the server's local time, not UTC.
                            CertINI.AddColumn("Timestamp", DateTime.Now, False)
                            CertINI.AddColumn("CertData", CertHash, False)
                            CertINI.DoInsert()

                        End If
                        ' The jump happens whether or not a row was inserted, so an existing
                        ' registration still ends the search with this user.
                        GoTo EndOfSearching
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found " + rstUser.RecordCount.ToString() + " usernames matching client cert CN in database. Unable to determine single user from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Cert was not trusted or no users found which matched the given cert CN")
                End If


                ' Stage four is identical to stage three except that it uses HTTPSingleSignOnField
                ' '2' and compares LoginName with the subject alternative name taken from the
                ' certificate.
                SqlQuery = "SELECT users.LoginName, users.Username, users.InstID FROM institutions" +
                    " LEFT JOIN users ON users.InstID = institutions.ID" +
                    " WHERE institutions.HTTPSingleSignOn='" + "1" + "'" +
                    " AND institutions.HTTPSingleSignOnField='2' AND users.Deleted = '0'AND users.LoginName='" +
                    SqlQuote(siGlobs.objUtility.ExtractSubjectAlternativeNameFromCert(MyCert)) +
                    "' AND institutions.ID IN (" +
                    "SELECT InstID FROM certinfo" +
                    " WHERE CertType='" + 2.ToString() + "'" +
                    " AND DataType='" + 2.ToString() + "'" +
                    " AND CertData='" + SqlQuote(siGlobs.objUtility.ExtractFieldFromCertSubject(MyCert.Issuer, "CN")) +
                    "');"

                siGlobs.objWrap.DoReadQuery(SqlQuery, rstUser, True, True)
                If rstUser IsNot Nothing AndAlso Not rstUser.EOF Then
                    If rstUser.RecordCount = 1 Then
                        LoginName = CStr(rstUser.Item("LoginName").Value)
                        OrgID = CStr(rstUser.Item("InstID").Value)
                        Dim Username As String = CStr(rstUser.Item("Username").Value)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found username matching client cert SAN in database: '" + LoginName + "', orgID '" + OrgID + "'")
                        ' now check if the certificate record is already in the database (not necesarilly for the same user!)
                        ' We don't check if it exists for this user, because we want to prevent the same certificate being registered with multiple users

                        If siGlobs.objWrap.DoReadQueryRow("SELECT ID FROM certinfo WHERE Username='" + SqlQuote(Username) + "' AND CertData='" + SqlQuote(CertHash) + "' AND DataType='" + 1.ToString() + "' AND CertType='" + 1.ToString() + "';", True) Is Nothing Then
                            ' Insert new record
                            Dim CertNewID As String = ""
                            ' Registers the certificate hash for this user exactly as the CN path
                            ' does, with the same CertType and DataType values.
                            siGlobs.objUtility.MakeNewCertID(CertNewID)
                            Dim CertINI As New DMLRecord(siGlobs, "certinfo")
                            CertINI.AddColumn("ID", CertNewID, False)
                            CertINI.AddColumn("Username", Username, False)
                            CertINI.AddColumn("InstID", OrgID, False)
                            CertINI.AddColumn("CertType", "1", False)
                            CertINI.AddColumn("DataType", "1", False)
                            CertINI.AddColumn("Timestamp", DateTime.Now, False)
                            CertINI.AddColumn("CertData", CertHash, False)
                            CertINI.DoInsert()
                        End If
                        GoTo EndOfSearching
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Found " + rstUser.RecordCount.ToString() + " usernames matching client cert SAN in database. Unable to determine single user from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": Cert was not trusted or no users found which matched the given cert SAN")
                End If

                ' Now do step 2 - find out which org(s) have the issuer cert (if any)

                SqlQuery = "SELECT authsources.* FROM authsources LEFT JOIN institutions ON authsources.InstID=institutions.ID WHERE institutions.AllowUsernameFromClientCert='1' AND institutions.AuthMethod IN ('" + CStr(20) + "','" + CStr(10) + "') AND authsources.SourceType='" + CStr(2) + "' AND authsources.LDAPAuthType='" + CStr(1) + "' AND authsources.LDAPClientCertField!='' AND authsources.Enabled='1' ORDER BY authsources.InstID ASC, authsources.Priority ASC;"
                ' Stage five reads enabled LDAP auth sources. Unlike the earlier stages, the
                ' query's return value is checked here, and a failed read sets ErrorCode 2046.
                ' Rows are ordered by InstID, then Priority. For example, rows (inst 5, prio 2),
                ' (inst 3, prio 1) and (inst 3, prio 0) are tried as inst 3 prio 0, inst 3 prio 1,
                ' then inst 5 prio 2.
                If siGlobs.objWrap.DoReadQuery(SqlQuery, rstUser, False, True) Then
                    If Not rstUser.EOF Then
                        While (Not rstUser.EOF)
                            Dim LDAPServerType As String = CStr(rstUser.Item("LDAPServerType").Value)
                            Dim LDAPPrimaryServer As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rstUser.Item("PrimaryServer").Value, ""))
                            ' Admin logins and passwords are stored encrypted per organisation.
                            ' Each one is decrypted with the current row's InstID and then passed
                            ' through XHTMLUnClean. A null column becomes "" before decryption.
                            Dim LDAPPrimaryServerAdminLogin As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rstUser.Item("PrimaryAdminLogin").Value, ""), CInt(rstUser.Item("InstID").Value), Nothing))
                            Dim LDAPPrimaryServerAdminPwd As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rstUser.Item("PrimaryAdminPassword").Value, ""), CInt(rstUser.Item("InstID").Value), Nothing))
                            Dim LDAPBackupServer As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rstUser.Item("BackupServer").Value, ""))
                            Dim LDAPBackupServerAdminLogin As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rstUser.Item("BackupAdminLogin").Value, ""), CInt(rstUser.Item("InstID").Value), Nothing))
                            Dim LDAPBackupServerAdminPwd As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rstUser.Item("BackupAdminPassword").Value, ""), CInt(rstUser.Item("InstID").Value), Nothing))
                            Dim LDAPUserObjClass As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rstUser.Item("LDAPUserObjClass").Value, ""))
                            ' The username attribute name is lower-cased before it is passed to
                            ' the LDAP search.
                            Dim LDAPUsernameField As String = SILDBWrap.MakeNonNull(rstUser.Item("LDAPUsernameField").Value, "").ToLower
                            ' matching fields
                            Dim LDAPClientCertField As String = SILDBWrap.MakeNonNull(rstUser.Item("LDAPClientCertField").Value, "")
                            Dim LDAPClientCertMatching_CertValue As Integer = CInt(SILDBWrap.MakeNonNull(rstUser.Item("LDAPClientCertMatching_CertValue").Value, ""))
                            Dim LDAPClientCertMatching_LDAPField As String = SILDBWrap.MakeNonNull(rstUser.Item("LDAPClientCertMatching_LDAPField").Value, "")
                            ' True only when the column holds exactly "1"; any other value gives
                            ' False.
                            Dim SSOClientCertSubjectMustMatchLDAPCert As Boolean = CBool(IIf(rstUser.Item("SSOClientCertSubjectMustMatchLDAPCert").Value = "1", True, False))

                            ' LoginName is overwritten on every iteration. An empty result means
                            ' this source found nobody, and the loop moves to the next row with
                            ' LoginName still empty.
                            LoginName = siGlobs.objEngine.FindLDAPUserWithCertAndBackupServer(CInt(LDAPServerType), LDAPPrimaryServer, LDAPPrimaryServerAdminLogin, LDAPPrimaryServerAdminPwd, LDAPBackupServer, LDAPBackupServerAdminLogin, LDAPBackupServerAdminPwd, LDAPUserObjClass, LDAPUsernameField, LDAPClientCertField, LDAPClientCertMatching_CertValue, LDAPClientCertMatching_LDAPField, MyCert, SSOClientCertSubjectMustMatchLDAPCert)
                            If LoginName <> "" Then
                                ' Only this LDAP path sets UsedCertificate. Database matches leave
                                ' it False, so FromCertToUser becomes "2" only for users found
                                ' through LDAP.
                                UsedCertificate = True
                                OrgID = CStr(rstUser.Item("InstID").Value)
                                ' The recordset is cleaned up before leaving the loop, so MoveNext
                                ' is not called on it afterwards.
                                rstUser.CleanUp()
                                Exit While
                            End If
                            rstUser.MoveNext()
                        End While
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": No useable auth sources found")
                    End If
                Else
                    ErrorCode = 2046
                    ErrorDescription = "Error reading database table 'authsources'"
                    siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName + ": " + ErrorDescription)
                End If
            End If
        Else
            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName + ": No client cert present")
        End If

' Reached by GoTo from any of the four database stages on a single match, or by falling through
' from the LDAP stage, the gateway check, or the no-certificate branch.
EndOfSearching:

        ' now store where the user should be redirected to in a cookie
        ' If we discovered that the user is present in the database, he will get redirected to the sign on page.
        ' Otherwise an error page will be shown.

        If LoginName <> "" Then
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName + ": Redirecting to signon transaction with login name '" + LoginName + "' and OrgID '" + OrgID + "'...")
            ' These values sit on siGlobs only until SaveArgumentsToSessionForRedirect copies them
            ' into the session for the signon transaction.
            siGlobs.LoginName = LoginName
            siGlobs.Transaction = "signon"
            siGlobs.OrgID = OrgID
            siGlobs.MyResponse.Cookies("InitialPage").Value = "certtouser.aspx"
            ' On success, the cookie points back to this page with a long-term expiry. The failure
            ' branch sets no expiry, so that cookie lasts only for the browser session.
            siGlobs.MyResponse.Cookies("InitialPage").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)
        Else
            ' On failure, the cookie holds the fallback page, which depends on whether a client
            ' certificate was presented at all.
            siGlobs.MyResponse.Cookies("InitialPage").Value = GetRedirectUrl()
        End If

        ' "2" means the login came from an LDAP certificate match. "1" covers database matches and
        ' failures alike.
        siGlobs.FromCertToUser = CStr(IIf(UsedCertificate, "2", "1"))
        ' Everything written to siGlobs above must be set before this call, and CleanupVariables
        ' must come after it.
        siGlobs.SaveArgumentsToSessionForRedirect(False)
        siGlobs.CleanupVariables()

        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, ThisAspx + " finished")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value stays inside one SQL string literal; for example
    ''' O'Brien becomes O''Brien.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    Private Function GetCertFromUserHash(ByRef UserHash As Hashtable, CertField As String) As X509Certificate2
        If UserHash.ContainsKey(CertField.ToLower) Then
            Dim ar() As Object = CType(UserHash.Item(CertField.ToLower), Object())
            If UBound(ar) >= 0 Then
                Dim CertBytes() As Byte = CType(ar(0), Byte())
                Dim Cert As New X509Certificate2(CertBytes)
                If Cert IsNot Nothing Then Return Cert
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns humancc.aspx when the wrapper reports a client certificate and human.aspx otherwise.
    ''' It relies on ClientCertWrapper already having been set by Main.
    ''' </summary>
    Public Function GetRedirectUrl() As String
        Return CStr(IIf(ClientCertWrapper.IsClientCertificatePresent, "humancc.aspx", "human.aspx"))
    End Function

End Class
