Imports System.Text.RegularExpressions
Imports System.Web
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Core

''' <summary>
''' Builds the guest access page. GetHTML runs once per request: it settles the guest session,
''' runs the posted transaction, renders the chosen form through XSL and writes the preference
''' cookies. The m_ fields carry state between the steps of that one call.
''' </summary>
Public Class SILGuestAccess
	Dim siGlobs As SILGlobals = Nothing
	Dim httpSession As SILHttpSessionWrapper

	Dim m_foundactivesession As Boolean = False
	Dim m_sessionfromdb As Boolean = False
	Dim m_sessioninstid As String = String.Empty
	Dim m_accesscode As String = String.Empty
	Dim m_validationcode As String = String.Empty
	Dim m_pkginfo As SILGuestPackageInfo
	Dim m_temppkginfo As SILGuestPackageInfo
	Dim m_pkgsent As Boolean = False
	Dim m_gotoselfprovisiondone As Boolean = False
	Dim m_nextform As String = String.Empty
	Dim m_isreply As Boolean = False
	Dim m_onloadcode As String = String.Empty
	Dim m_header As String = String.Empty
	Dim m_status As String = String.Empty
	Dim m_content As String = String.Empty

	''' <summary>
	''' Returns the page HTML. Failures outside the session checks return the exception page, or
	''' a fixed text if building that page also fails.
	''' </summary>
	Public Function GetHTML(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As HttpApplicationState) As String
		Dim Lang As String = String.Empty
		Dim tmpHTML As String = String.Empty
		Dim TrySignon As Boolean
		Dim ArgSave06 As String

		Try
			siGlobs = New SILGlobals
			httpSession = New SILHttpSessionWrapper(siGlobs, parmSession)
			siGlobs.InitGlobals(parmRequest, parmResponse, httpSession, parmApplicationState)
			siGlobs.InitVariables(True)
			siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot

			'-----------------------------------
			' Start code specific to this page
			'
			siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- guestaccess.aspx starting ------------------------")

			siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Session ID: " & siGlobs.objSession.SessionID)

			' check to see if the user session is a regular user
			If siGlobs.objSession.GetValue("MyPermission") <> String.Empty AndAlso Integer.Parse(siGlobs.objSession.GetValue("MyPermission")) >= 6 Then
				siGlobs.objDebug.Log(DebugLevels.dlWarning, "Found existing registered user session; clearing for guest use....")
				siGlobs.objUser.ClearSession()
			End If

			m_pkginfo = New SILGuestPackageInfo(siGlobs)
			m_temppkginfo = New SILGuestPackageInfo(siGlobs)

			siGlobs.GetIncomingVariables(False)
			TrySignon = SILUtility.StrToBool(siGlobs.FromSignon) Or String.IsNullOrEmpty(siGlobs.Arg06)

			' m_pkginfo starts from the session copy and is saved back at the end of GetHTML.
			m_pkginfo.LoadFromSession()

			siGlobs.GetOrgID(m_pkginfo.InstID)

			'****************************************************************************************************'
			' Thoroughly initialize the language settings. Anything done before this point has 							'
			' to deal with bad or missing languages.																											'
			'****************************************************************************************************'
			Lang = siGlobs.GetLangCode()
			If Lang <> String.Empty Then
				siGlobs.objI11N.SetLang(Lang)
			End If

			siGlobs.ReadRegistryHuman()

			ArgSave06 = String.Empty

			Try
				Dim u As String = siGlobs.objSession.GetValue("MyUsername")
				Dim ActiveInstID As String = String.Empty
				Dim ActivePkgCode As String = String.Empty

				' First make sure that even for the case of self-provisioned access codes that the username is
				' "Guest" rather than the actual email.
				If u = "Guest" AndAlso m_pkginfo.AccessCode = String.Empty Then
					u = String.Empty
				End If

				' LookupActiveSession returns the session's username and fills ActiveInstID
				' and ActivePkgCode by reference.
				u = siGlobs.objUser.LookupActiveSession(u, siGlobs.objSession.SessionId, ActiveInstID, ActivePkgCode)
				If u = "Guest" Then
					If ActiveInstID = String.Empty Then
						' this is a wacky situation; the permission from the db indicates this is
						' a guest session, but there's no orgid indicated, so cannot verify the
						' package id is attached to it or what the reason for the entry in the
						' session table of "guest" was. It might actually have been from an
						' earlier anonymous session that was turned into guest, in which case
						' attaching the package id accidentally to this session would not be
						' desired.
						m_foundactivesession = True
						m_sessioninstid = siGlobs.OrgID
						m_accesscode = m_pkginfo.AccessCode
						m_validationcode = m_pkginfo.ValidationCode
					Else
						siGlobs.OrgID = ActiveInstID
						' Without a loadable package code the session is cleared.
						' m_foundactivesession stays False, so the access code must be given
						' again below.
						If ActivePkgCode = String.Empty OrElse Not m_temppkginfo.LoadPackageInfoFromAccessCode(ActivePkgCode) Then
							' serious database or other error, so clear out the session to prevent something from happening.
							siGlobs.objUser.ClearSession()
						Else
							' in case the user navigated from organization to organization through
							' manually entering a human.aspx style signon URL with OrgID rather than going
							' through the s74 page, the session OrgID might not match up with the
							' access code's OrgID. If that's the case, clear the session and let the
							' next attempt to access sort everything out. Try to sort it out here
							' would be unnecessarily complicated.
							If m_temppkginfo.InstID <> ActiveInstID Then
								' The package's organization becomes the current one and
								' m_temppkginfo is emptied, so the anonymous path below starts
								' in that organization.
								siGlobs.OrgID = m_temppkginfo.InstID
								m_temppkginfo = New SILGuestPackageInfo(siGlobs)
								siGlobs.objUser.ClearSession()
							Else
								m_foundactivesession = True
								m_sessionfromdb = True
								m_sessioninstid = siGlobs.OrgID
								m_accesscode = m_temppkginfo.AccessCode
								m_validationcode = m_temppkginfo.ValidationCode
							End If
						End If
					End If
				Else
					' Any other named user's session is cleared; "Anonymous" and an empty name
					' leave the session as it is.
					If u <> "Anonymous" AndAlso u <> "" Then
						siGlobs.objDebug.Log(DebugLevels.dlWarning, "Found existing registered user session; clearing for guest use....")
						siGlobs.objUser.ClearSession()
					End If
				End If

				' Signoff removes the session and resets the state, so the session-reuse block
				' below is skipped and the Finally block redirects to human.aspx.
				If siGlobs.Transaction.ToLower() = "signoff" Then
					If m_pkginfo.IsSelfProvisioned OrElse m_temppkginfo.IsSelfProvisioned Then
						m_gotoselfprovisiondone = True
					Else
						SetInfoStatus(siGlobs.objI11N.GetMsg(29000))
					End If
					siGlobs.objUser.RemoveSession()
					ClearVariables()
				End If

				' For a signoff or postmsgfile transaction, by the time we get here they will have terminated or set
				' the session in motion. So skip this step.
				If m_foundactivesession AndAlso siGlobs.Transaction.ToLower() <> "msgpassword" Then
					' for each transaction from this point on which requires the entry of an Access Code (e.g. no Arg06 as part
					' of the transaction, or Arg06 contains the correct Access Code), we want to prolong the session. If Arg06
					' contains a Validation Code (e.g. not a ZIP or other consecutive high-to-low ASCII value series string
					' with only a-z A-Z 0-9), or contains an Access Code that's different than the one in the session, 
					' kill this current session
					If siGlobs.Arg06 = String.Empty OrElse siGlobs.Arg06 = m_accesscode Then
						' Go to this point only if we know we can maintain the current session.
						If m_sessionfromdb Then
							' A session found in the database replaces the session copy of the
							' package with the one loaded from its access code.
							m_pkginfo.CopyFromPackageInfo(m_temppkginfo)
						End If
						siGlobs.objUser.ActAsGuestInInst(siGlobs.OrgID, m_pkginfo.EmailAddr, m_sessionfromdb)
						siGlobs.objUser.UpdateSession()
						' Leaving the Try block with GoTo still runs the Finally block first.
						' That block either redirects or picks m_nextform from m_accesscode
						' and m_validationcode before StartWork is reached.
						GoTo StartWork
					End If
				End If
				' From here the request runs as an anonymous user of siGlobs.OrgID until a
				' validation code is accepted.
				siGlobs.objUser.ActAsAnonymousInInst(siGlobs.OrgID)
				siGlobs.objSession.SetValue("MyUsername", "Anonymous")

				' For a sign-on attempt the access code comes from Arg02. The Arg06 value is
				' kept in ArgSave06 so the redirect can pass it back to human.aspx after a
				' password attempt.
				If TrySignon Then
					ArgSave06 = siGlobs.Arg06
					siGlobs.Arg06 = siGlobs.Arg02
				End If

				' the incoming variable Arg06 at this point contains the Access Code. If it's not provided, that's a 
				' security violation and we should throw a real error. If it is provided, make sure it's correct. Try
				' to load the package info for this access code. If that fails, the bad access code causes an exception
				' to be thrown.
				m_accesscode = siGlobs.Arg06
				If m_accesscode = String.Empty Then
					Throw New Exception("No access code specified")
				End If
				' A code equal to the session package's code skips reloading; both branches
				' still pass the host check below.
				If m_accesscode = m_pkginfo.AccessCode Then
					' do nothing
				Else
					' Each rejection sets the warning and writes an audit entry, then throws
					' so the rest of the checks is skipped.
					If Not m_temppkginfo.LoadPackageInfoFromAccessCode(m_accesscode) Then
						SetWarningStatus(siGlobs.objI11N.GetMsg(29001))
						m_accesscode = String.Empty
						siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2025, "", "", "", "", "Invalid package access code.", "", "", "", 0, "", "", "", "")
						Throw New Exception("Invalid package access code")
					End If

					' set the correct OrgID if needed. If not the same, then the likely situation here is that 1) there's
					' an active guest session in progress, then 2) the browser navigated to guestaccess.aspx with an
					' access code other than the active session's access code. Because this time around the OrgID in the
					' siGlobs object comes from the siLock cookie, attempting to use a guest access code from a different
					' organization than the cookie clearly indicates will be bogus: it'll cause the code 27100 "invalid
					' organization" error dialog to appear and it's Not Good whatsoever that this code can't enforce a
					' separation between such a combination of unrelated guest access codes and organizations. Therefore
					' explicity make that happen by setting the anonymous session to the new organization. So if there
					' are any random guest access codes in emailed links or Forward As Link operations, the system won't
					' become temporarily confused in certain highly unusual situations (where the siLock cookies are
					' missing or invalid in some way...). This isn't the solution to the root problem, but a failsafe.
					If m_temppkginfo.InstID <> siGlobs.OrgID Then
						siGlobs.OrgID = m_temppkginfo.InstID
						' Must set an anonymous session to the target Org (identified in m_temppkginfo.InstID)
						siGlobs.objUser.ActAsAnonymousInInst(siGlobs.OrgID)
					End If

					'  Prior to 2011.08, okay to ignore potential errors upon checking permission since we want anonymous access. 
					' As of ValvoVex 2011.08, "CheckIfAllowedAtHost" returns True when the access is allowed at the current DMZ node
					If Not CheckIfAllowedAtHost() Then
						SetWarningStatus(siGlobs.objI11N.GetMsg(29001))
						m_accesscode = String.Empty
						siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2976, "", "", "", "", siGlobs.objUser.ErrorDescription, "", "", "", 0, "", "", "", "")
						Throw New Exception("Not allowed to access this host")
					End If

					m_pkginfo.CopyFromPackageInfo(m_temppkginfo)
				End If

				' If not allowed to access this host throw an exception.

				If Not CheckIfAllowedAtHost() Then
					SetWarningStatus(siGlobs.objI11N.GetMsg(29002))
					siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2976, "", "", "", "", siGlobs.objUser.ErrorDescription, "", "", "", 0, "", "", "", "")
					Throw New Exception("Not allowed to access this host")
				End If

				' the incoming variable Arg07 at this point either contains the Validation Code, or m_validationcode
				' stored in the session contains the Validation Code
				m_validationcode = String.Empty
				' Only msgpassword checks a validation code. For every other transaction
				' m_validationcode stays empty here, so the password form or the sign-on
				' redirect follows.
				If siGlobs.Transaction.ToLower() = "msgpassword" Then
					m_validationcode = siGlobs.Arg07
					If m_validationcode = m_pkginfo.ValidationCode Then
						' validation code match = good
						siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, String.Format("{0}:{1}", "Guest", m_pkginfo.EmailAddr), "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 0, "", "", "", "", "", "", "", "", 0, "", "", "", "")
					ElseIf m_validationcode = String.Empty Then
						' check to see if Arg07 is the empty string. That means to look at Arg01 to see if that has the
						' password in it. This is how self-provisioned access to guest file access packets work.
						If siGlobs.objEngine.msgEngine.MsgMakeGuestFileValidationCode(m_accesscode, siGlobs.Arg01) <> m_pkginfo.ValidationCode Then
							' validation code match = good; else throw an exception, which this ASP.NET
							' form will handle more gracefully than a hard exception
							SetWarningStatus(siGlobs.objI11N.GetMsg(29002))
							siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 2025, "", "", "", "", "Incorrect password.", "", "", "", 0, "", "", "", "")
							Throw New Exception("Incorrect password")
						Else
							m_validationcode = m_pkginfo.ValidationCode
							siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, String.Format("{0}:{1}", "Guest", m_pkginfo.EmailAddr), "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 0, "", "", "", "", "", "", "", "", 0, "", "", "", "")
						End If
					Else
						' no password or an invalid code submitted, and it's not empty. 
						m_validationcode = String.Empty
						SetWarningStatus(siGlobs.objI11N.GetMsg(29002))
						siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestAccess, siGlobs.OrgID, "Anonymous", "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, 2025, "", "", "", "", "Incorrect validation code.", "", "", "", 0, "", "", "", "")
						Throw New Exception("Incorrect validation code")
					End If
					' A session found earlier is cleared before the new guest identity is set
					' up.
					If m_foundactivesession Then
						siGlobs.objUser.ClearSession()
					End If

					siGlobs.objUser.ActAsGuestInInst(siGlobs.OrgID, m_pkginfo.EmailAddr, True)

					' now that validation procedure is taking place, 
					' add new session ID after successful validation for this guest visitor
					' to mitigate the session fixation vulnerability

					siGlobs.objUser.InsertSession("", m_accesscode, Nothing)
					' If reissuing fails, the old session ID is kept and only a debug line is
					' written.
					If Not httpSession.ReIssueNewSessionID() Then
						siGlobs.objDebug.Log(DebugLevels.dlWarning, "GuestAccess: failed to re-issue new session ID upon successful signon. Using old session ID instead.")
					End If
				End If
			Catch ex As Exception
				siGlobs.objDebug.Log(DebugLevels.dlComments, "SILGuestAccess.GetHTML: " & ex.Message)
			Finally
				' The redirect takes precedence over every form choice. It happens on any
				' signoff, and on a sign-on attempt (FromSignon set, or no Arg06) that did not
				' end with a validation code.
				If ((TrySignon AndAlso m_validationcode = String.Empty) OrElse (siGlobs.Transaction.ToLower() = "signoff")) Then
					' If we have Signon information, redirect to Human.aspx.
					Dim redirectURL As String = siGlobs.MyRequest.ServerVariables.Get("PATH_INFO")
					' The page name in PATH_INFO is swapped for human.aspx in any letter case.
					redirectURL = Replace(redirectURL, "guestaccess.aspx", "human.aspx", Compare:=CompareMethod.Text)
					redirectURL &= "?OrgID=" & siGlobs.OrgID
					redirectURL &= "&Language=" & siGlobs.objI11N.GetLang()
					If siGlobs.LoginName <> String.Empty Then
						redirectURL &= "&Username=" & HttpUtility.UrlEncode(siGlobs.LoginName)
					End If
					If siGlobs.Arg12 <> String.Empty Then
						redirectURL &= "&Arg12=" & siGlobs.Arg12
					End If
					If siGlobs.Transaction.ToLower() = "msgpassword" Then
						' preserve the original access code if a password was attempted
						If ArgSave06 <> String.Empty Then
							redirectURL &= "&Arg06=" & ArgSave06
						End If
					End If
					siGlobs.objDebug.Log(DebugLevels.dlComments, "GuestAccess_GetHTML: Redirecting to human.aspx, the common sign-on page: " & redirectURL)
					siGlobs.CleanupVariables()
					' Response.Redirect ends the request by raising ThreadAbortException,
					' which the outer handler catches; tmpHTML stays empty on this path.
					siGlobs.MyResponse.Redirect(redirectURL)
				Else
					' Figure out which form to show
					If m_accesscode = String.Empty Then
						m_nextform = "promptaccesscode"
					ElseIf m_validationcode = String.Empty Then
						m_nextform = "promptpassword"
					Else
						If siGlobs.Arg12 = String.Empty OrElse siGlobs.Arg12 = "message" Then
							m_nextform = "pkgview"
						Else
							m_nextform = siGlobs.Arg12
						End If
					End If
				End If

				siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILGuestAccess.GetHTML: Input access code: " & m_accesscode)
				' Only whether a validation code is present is logged, never its value.
				siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILGuestAccess.GetHTML: Input validation code: " & IIf(m_validationcode = String.Empty, String.Empty, "(suppressed)"))
				siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "SILGuestAccess.GetHTML: Nextform: " & m_nextform)
			End Try

StartWork:

			' Order matters here. PerformAction may change m_nextform and the status, and
			' DisplayFreshData builds m_content and m_onloadcode from them. MakePageHTML then
			' reads all of these along with m_header.
			PerformAction()
			DisplayFreshData()

			MakeHeader()

			tmpHTML = MakePageHTML()

		Catch exth As System.Threading.ThreadAbortException
			' When Response.End, Response.Redirect is called, this exception is thrown.
			' So catch this exception and ignore it.
			siGlobs.CleanupVariables()

		Catch ex As Exception
			siGlobs.objDebug.LogException("SILGuestAccess.GetHTML", ex)
			Try
				tmpHTML = siGlobs.objUtility.MakeExceptionPage(ex, "")
			Catch exx As Exception
				siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILGuestAccess: Caught exception attempting to generate an error report")
				siGlobs.objDebug.LogException("SILGuestAccess.GetHTML", exx)
				Return "A serious error occurred while trying to generate an error report. Please contact technical support for assistance."
			End Try
		End Try

		' The organization cookie is written only for a non-zero OrgID; the language cookie
		' below is always written.
		If siGlobs.OrgID <> 0 Then
			'   Puts a COOKIE in the users's browser so that next time it hits this server, it will know its orgid already
			siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Setting long-term COOKIE to hold Inst #" & siGlobs.OrgID)
			siGlobs.MyResponse.Cookies("siLockLongTermInstID").Value = siGlobs.OrgID
			siGlobs.MyResponse.Cookies("siLockLongTermInstID").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)
		End If

		'   Puts a COOKIE in the users's browser so that next time it hits this server, it will know its language already
		siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Setting COOKIE DALTAREXLang to " & siGlobs.objI11N.GetLang())
		siGlobs.MyResponse.Cookies("DALTAREXLang").Value = siGlobs.objI11N.GetLang()
		siGlobs.MyResponse.Cookies("DALTAREXLang").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)

		siGlobs.MyResponse.Cookies("JavascriptTest").Value = "0"            ' this gets filled in with either 1 or 2 as the page loads
		siGlobs.MyResponse.Cookies("DesignModeTest").Value = "0"            ' this gets filled in with only 1 as the page loads
		siGlobs.MyResponse.Cookies("NoWiz").Value = siGlobs.NoWiz   ' reset the WizFlag cookie: if it does not show on the next page view, then the flag is off and wizards can be displayed.

		' Create a cookie that expresses this page to the Wiztasking engine, which can parse and inspect the contents
		' to determine that a re-install of the active Wizard(s) is required. This can happen automatically in cases
		' such as a significant crypto library upgrade is applied in IIS.
		' From MSDN: The cookie string must appear on one line in the Web page file, so do not press the Enter key when
		' setting this cookie.
		If siGlobs.objSession.GetValue("WizVerCookieSent") = "" Then
			' Entries are separated by "|" and each holds three "#"-separated fields. The
			' cookie value is the result of GetMinWizVersionNumeric, then "^", then the whole
			' list. It is sent once per session, guarded by WizVerCookieSent.
			Const WizVersionList As String = "3.1.5.0#4BD31B20-D5CB-45c6-94B5-EA50678F0A48#3.1.5" & "|3.1.7.0#BAACAF97-A065-46f0-BB6F-C8EDD4C00761#3.1.7" & "|3.2.0.0#CF71EA6C-6ABF-4bb7-B140-BBB26F9BD65D#3.2.0" & "|3.3.0.0#CD72F011-CDD1-4c44-86D4-37E97CCED9BC#3.3.0" & "|3.3.1.0#FB5FF2C3-B7EB-4394-804A-F5820554B59A#3.3.1" & "|3.4.0.0#A81DF11E-14EB-48f6-B7CF-8D06AB608DE3#3.4.0" & "|3.4.2.0#C5C02C87-534E-4bcd-A007-54975CF8BBAF#3.4.2" & "|4.0.0.0#9D27C3FA-6662-4d29-99FB-A58A405FD584#4.0.0" & "|4.5.0.0#03DED275-9DA6-450e-8A34-26684B2DDC78#4.5.0" & "|5.0.0.0#02E58850-DBD8-40d9-8897-1F9F9471023C#5.0.0" & "|5.1.0.0#DC811A54-8FE7-4653-9DB6-49CEABCE705A#5.1.0" & "|5.5.0.0#0E409091-0585-415e-88B9-820BDC57094C#5.5.0" & "|6.0.0.0#9C5FFF8F-0FE6-47ac-A0E6-85EF424F9D32#6.0.0" & "|6.5.0.0#F589CCFE-5DCE-4009-844F-61433375F69B#6.5.0" & "|7.0.0.0#B25AB9F1-B8A2-4072-8964-00C7EDF99750#7.0.0" & "|7.1.0.0#CE335477-C2B3-4b59-8305-5D9A77D1F133#7.1.0" & "|7.1.1.0#F88513AE-2CEB-4f9a-A863-CDC9913E3308#7.1.1" & "|7.5.0.0#B2BF7972-1410-4501-8D5E-E42445D6D6E5#7.5.0" & "|7.5.1.0#AFD262A2-9495-44de-B08A-D721B0D0D767#7.5.1" & "|8.0.0.0#53A13770-347C-46e5-8C8E-54F514346BED#8.0.0" & "|8.1.0.0#32E1ADD2-BE60-450e-9DF3-7CAAD1291A26#8.1.0" & "|8.2.0.0#D5E8967C-C451-406e-AA2F-62DB81D47CF9#8.2.0" & "|8.3.0.0#49B0CB30-31EB-4907-8312-4EA4B02DB4E1#8.3.0" & "|9.0.0.0#72DBA6B5-BDCD-4622-959B-9C9BD959C764#9.0.0" & "|9.5.0.0#58804433-7A99-4f6c-A95A-38D721B7E57D#9.5.0" & "|9.6.0.0#5C6BA75D-7888-4F07-BAB1-080C59F88D11#9.6.0" & "|10.0.0.0#7DF2666E-F78E-4905-8368-199D92FB014F#10.0.0" & "|10.1.0.0#dcb786c7-4210-43d1-8944-55a2dcf9c3dc#10.1.0"
			Dim WizCookieValue As String = siGlobs.objUtility.GetMinWizVersionNumeric(siGlobs.MinWizVersion, WizVersionList) & "^" & WizVersionList
			siGlobs.MyResponse.Cookies("WizardVersions").Value = WizCookieValue
			siGlobs.objSession.SetValue("WizVerCookieSent", "1")
		End If
		siGlobs.MyResponse.Cookies("LongTermCookieExpireDate").Value = siGlobs.objUtility.FormatDateForJS(siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration))
		' m_pkginfo is written back to the session last. Whatever it holds here, whether reset
		' by ClearVariables or newly loaded, is what the next request's LoadFromSession sees.
		m_pkginfo.SaveToSession()

		siGlobs.CleanupVariables()
		siGlobs.SetHTTPToNoCaching()
		siGlobs.SetHTTPSecurityHeaders()
		' Every two-byte UTF-8 sequence C2 A0 in the output is replaced by the &nbsp; entity.
		Return tmpHTML.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {&HC2, &HA0}), "&nbsp;")
	End Function

	''' <summary>
	''' Each call replaces m_status, so only the last status set during a request is shown.
	''' </summary>
	Private Sub SetStatus(ByVal statustype As String, ByVal msg As String)
		Dim xml As String
		xml = SILUtility.MakeTag("root",
			SILUtility.MakeTag("Severity", statustype),
			SILUtility.MakeCDataTag("Message", msg))
		m_status = siGlobs.objUtility.XMerge(xml, "status25.xsl")
	End Sub

	Private Sub SetInfoStatus(ByVal msg As String)
		SetStatus("Info", msg)
	End Sub

	Private Sub SetWarningStatus(ByVal msg As String)
		SetStatus("Warning", msg)
	End Sub

	Private Function CheckIfAllowedAtHost() As Boolean
		' This is the new way of determining guest permission: set to false if and only if guests are not allowed at
		' this DMZ node. Treat all other error conditions as though guests are indeed allowed here.
		Return siGlobs.objUser.IsGuestAllowedAtHost()
	End Function

	Private Function MakeStandards() As String
		Dim sTarget As String

		' The r parameter carries a fresh random integer on each call, so the target URL
		' differs on every render.
		sTarget = String.Format("{0}?r={1}", siGlobs.MyRequest.ServerVariables.Get("PATH_INFO"), siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString)

		Return _
			SILUtility.MakeTag("Target", sTarget) & _
			SILUtility.MakeTag("Browser", siGlobs.AgentBrand) & _
			SILUtility.MakeTag("BrowserVersion", siGlobs.AgentVersion) & _
			SILUtility.MakeTag("AccessCode", m_accesscode) & _
			SILUtility.MakeTag("ValidationCode", m_validationcode) & _
			SILUtility.MakeTag("LocalDoc", RegUtility.GetSILRegValueDef("LocalDoc", "0"))
	End Function

	Private Function MakePassThrough() As String
		Return SILUtility.MakeTag("PassThrough", siGlobs.MakeArgumentXML())
	End Function

	Private Sub PerformAction()
		Select Case siGlobs.Transaction
			' This Select compares Transaction exactly as sent, while the checks below
			' lowercase it. Only these four lowercase values skip the CSRF token comparison.
			Case "", "dummy", "msgpassword", "signoff"
				' none of these transactions require the validation of a session, so skip past the session validation
				' check below

			Case Else
				' the informing of a guest that they're not logged in is special in that a previous session that they
				' had (from having been given an entry code of "guest") is gone, so skip the session validation check
				' below. Everywhere else need to check it unless the session is to be killed. If there is no session,
				' that's no cause for concern. If there is a session that doesn't match, however, then that's a big
				' problem and the action needs to be taken below.

				' Note that if siGlobs.objUtility returns an empty string that will certainly be a mismatch with the
				' expected valid CSRF Token.
				If siGlobs.objUtility.GetCT <> siGlobs.CsrfTokenIncoming Then
					siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "Invalid CsrfToken value; will not run the transaction.")
					SetWarningStatus(siGlobs.objI11N.GetMsg(20271))
					Exit Sub
				End If
		End Select

		' if we are logged in as anonymous, and allowed to log in, but the session has timed out 
		' then we need to prevent certain transactions from being executed

		' As of ValvoVex 2011.11, the guest account needs to be set to Guest if there's a self-provisioned 
		' access code to work with. The fact that anonymous permission would be required by signing off from 
		' a self-provisioned guest access code isn't a problem, as the prior call to "preprocpagenopermissionsignon.vb"
		' in guestaccess.aspx.vb handles this anomoly and makes the permission Guest when it should be.

		If siGlobs.objUser.IsAnonymous() AndAlso siGlobs.Transaction <> "" AndAlso siGlobs.Transaction.ToLower() <> "signoff" AndAlso siGlobs.Transaction.ToLower() <> "dummy" AndAlso siGlobs.Transaction.ToLower() <> "msgpassword" Then

			SetWarningStatus(siGlobs.objI11N.GetMsg(29003))

			siGlobs.ClearArguments()

			' redirect the form over to the password page if 
			' 1) the package is not posted, or 
			' 2) the submitted password has failed
			If m_nextform.ToLower() <> "promptpassword" Then
				m_nextform = "promptaccesscode"
			End If

			Exit Sub
		End If

		Select Case siGlobs.Transaction.ToLower()
			Case "msgpassword"
				' For self-provisioned packages Arg01 carried the password checked in GetHTML.
				' Clearing it keeps that value from appearing as a subject or among the
				' pass-through arguments of a later form.
				siGlobs.Arg01 = String.Empty

				If siGlobs.objUtility.ShouldSendToWizInitial(True) Then
					' Arg11 holds the form GetHTML chose, and the wizard page is shown in its
					' place.
					siGlobs.Arg11 = m_nextform
					m_nextform = "wizinitial"
					Exit Select
				End If

			Case "secmsgreply"
				m_nextform = "pkgreply"

			Case "secmsgpost"
				Dim sNewAttachIDs As String = siGlobs.Opt10
				If sNewAttachIDs.Length > 1 Then
					' one or more recipients successfully had the message post
					siGlobs.Arg09 = SILUtility.DelimitAppend(siGlobs.Arg09, sNewAttachIDs, ",")
					If siGlobs.Opt11 = String.Empty Then
						SetInfoStatus(siGlobs.objI11N.GetMsg(20016))
					Else
						SetWarningStatus(siGlobs.Opt11)
					End If
				ElseIf siGlobs.Opt11.Length > 0 Then
					' no recipients got the message post
					SetWarningStatus(siGlobs.Opt11)
				End If

				siGlobs.objEngine.msgEngine.MsgGetSubjectAndBodyIfNec(siGlobs.Arg01, siGlobs.Arg04, siGlobs.Arg05.ToLower())

				' Arg04 is replaced by its cleaned value. If cleaning changed anything, the
				' send is turned into an edit so the guest sees the altered body before it
				' goes out.
				Dim cMessage As CleanedMessage = New CleanedMessage(siGlobs.Arg04, True)
				siGlobs.Arg04 = cMessage.Value
				If cMessage.IsChanged Then
					SetWarningStatus(siGlobs.objI11N.GetMsg(29004))
					siGlobs.Arg05 = "edit"
				End If

				Select Case siGlobs.Arg05.ToLower()
					Case "edit"
						If siGlobs.Arg12.ToLower() = "wizchangejava" Or siGlobs.Arg12.ToLower() = "wizchangeactivex" Or siGlobs.Arg12.ToLower() = "wizchangejs" Then
							' Keep the message being composed while the wizard is being changed.
							siGlobs.objSession.SetValue("MyArgs_Arg01", SILUtility.XHTMLClean(siGlobs.Arg01, True))
							siGlobs.objSession.SetValue("MyArgs_Arg04", siGlobs.Arg04)
							siGlobs.objSession.SetValue("MyArgs_Arg08", siGlobs.Arg08)
							siGlobs.objSession.SetValue("MyArgs_Arg09", siGlobs.Arg09)
						Else
							m_nextform = "pkgcompose"
						End If

					Case "removeattch"
						If siGlobs.Opt06 <> String.Empty Then
							' Remove a specific attachment. Remember the ID of the removed
							' attachment so the next attachment sent can overwrite it.
							siGlobs.objEngine.msgEngine.MsgRemoveAttachment(siGlobs.Opt06, siGlobs.Arg09)
							SetInfoStatus(siGlobs.objI11N.GetMsg(20013))
						End If
						m_nextform = "pkgcompose"

					Case "send", "sendauto"
						' User wants to send, but since we are giving some other thing a chance to optionally cancel it,
						' change it to "Send" now. If another thing cancels it, we'll change it to "cancel", below.
						siGlobs.Arg05 = "send"

						Dim guestaccesscode As String = siGlobs.objEngine.msgEngine.MsgPostForGuest(m_pkginfo, siGlobs.Arg01, cMessage, siGlobs.Arg09, siGlobs.Arg08, siGlobs.Opt19)
						' MsgPostForGuest returns "0" when the send did not happen; any other
						' value is the access code shown in message 20060. ErrorCode 4405
						' drops the draft and returns to the package view, while any other
						' error keeps the compose form.
						If guestaccesscode = "0" Then
							' user canceled the send
							SetWarningStatus(siGlobs.objEngine.ErrorDescription)

							If siGlobs.objEngine.ErrorCode = 4405 Then
								m_nextform = "pkgview"
								siGlobs.Arg01 = String.Empty
								siGlobs.Arg04 = String.Empty
								siGlobs.Arg09 = String.Empty
							Else
								m_nextform = "pkgcompose"
							End If
						Else
							m_pkgsent = True
							If m_pkginfo.IsSelfProvisioned Then
								' Single quotes in the access code are doubled to keep it
								' inside the SQL string literal. A self-provisioned package is
								' then marked viewed, the session is removed and the state
								' reset, so the done page follows.
								siGlobs.objWrap.DoUpdateQuery("UPDATE guestfileaccess SET Viewed=1 WHERE AccessCode='" & m_accesscode.Replace("'", "''") & "'")
								m_gotoselfprovisiondone = True
								siGlobs.objUser.RemoveSession()
								ClearVariables()
							Else
								' take succesful guest recipient to the package view screen, showing the info message
								SetInfoStatus(siGlobs.objI11N.GetMsg(20060, guestaccesscode))
								m_nextform = "pkgview"
								siGlobs.Arg01 = String.Empty
								siGlobs.Arg04 = String.Empty
								siGlobs.Arg09 = String.Empty
							End If
						End If

					Case "cancel"
						siGlobs.objEngine.msgEngine.MsgRemoveAllAttachments(siGlobs.Arg09)
						siGlobs.Arg01 = String.Empty
						siGlobs.Arg04 = String.Empty
						siGlobs.Arg09 = String.Empty

				End Select

		End Select
	End Sub

	Private Sub DisplayFreshData()
		' This is checked before the anonymous test so the done page still shows after a
		' self-provisioned send has removed the session.
		If m_gotoselfprovisiondone Then
			m_content = MakePageSelfProvisionDone()
			Exit Sub
		End If

		' Anonymous users get only the two prompt forms. Any other choice clears the arguments
		' and shows the access-code prompt.
		If siGlobs.objUser.IsAnonymous() AndAlso m_nextform.ToLower() <> "promptaccesscode" AndAlso m_nextform.ToLower() <> "promptpassword" Then
			siGlobs.ClearArguments()
			m_content = MakePagePromptAccessCode()
			Exit Sub
		End If

		' Self-Provisioning guest user can ONLY prepare new material; disallow opening the prior
		' message, or replying to it. Change over to the "new message" form if an attempt is made
		' to view the message or reply to it.

		If m_pkginfo.IsSelfProvisioned Then
			If m_nextform.ToLower() = "pkgview" OrElse m_nextform.ToLower() = "pkgreply" Then
				m_nextform = "pkgcompose"
			End If
		End If

		Select Case m_nextform.ToLower()
			Case "promptaccesscode"
				m_content = MakePagePromptAccessCode()

			Case "promptpassword"
				m_content = MakePagePromptPassword()

			Case "pkgview"
				m_content = MakePagePackageView()

			Case "pkgreply"
				Dim msgDoc As System.Xml.XmlDocument = siGlobs.objEngine.msgEngine.MsgGetDoc(m_pkginfo.PkgID, False)
				' A value of 2 from MsgGetNoReplyAllFromDoc blocks the reply; warning 20269
				' and the package view are shown instead.
				If siGlobs.objEngine.msgEngine.MsgGetNoReplyAllFromDoc(msgDoc) <> 2 Then
					siGlobs.Arg01 = SILUtility.XHTMLUnClean(siGlobs.objEngine.msgEngine.MsgGetSubject(m_pkginfo.PkgID))
					siGlobs.Arg04 = siGlobs.objEngine.msgEngine.MsgMakeForwardReplyBody(m_pkginfo.PkgID, siGlobs.objEngine.msgEngine.MsgGetBodyFromDoc(msgDoc))
					siGlobs.Arg08 = m_pkginfo.EmailAddr
					' The prefix is added only when the subject does not already start with
					' "Re:", so repeated replies do not stack it.
					If Not siGlobs.Arg01.StartsWith("Re:") Then
						siGlobs.Arg01 = "Re: " & siGlobs.Arg01
					End If
					m_isreply = True
					m_content = MakePagePackageCompose()
				Else
					SetWarningStatus(siGlobs.objI11N.GetMsg(20269))
					m_content = MakePagePackageView()
				End If

			Case "pkgcompose"
				CheckForArgInSession("MyArgs_Arg01")
				CheckForArgInSession("MyArgs_Arg04")
				CheckForArgInSession("MyArgs_Arg08")
				CheckForArgInSession("MyArgs_Arg09")
				siGlobs.Arg01 = SILUtility.XHTMLUnClean(siGlobs.Arg01)
				siGlobs.Arg08 = SILUtility.XHTMLUnClean(siGlobs.Arg08)
				If siGlobs.Arg08 = "" Then
					siGlobs.Arg08 = m_pkginfo.EmailAddr
				End If
				m_content = MakePagePackageCompose()

			Case "wizinitial"
				If siGlobs.objUtility.WizardAvailableActiveX() OrElse siGlobs.objUtility.WizardAvailableJava() Then
					m_content = MakePageWizInitial()
				Else
					m_content = MakePagePackageView()
				End If

			Case "wizchangejava"
				If siGlobs.objUtility.WizardAvailableJava() Then
					m_content = MakePageWizChangeJava()
				Else
					m_content = MakePagePackageView()
				End If

			Case "wizinstalljava"
				If siGlobs.objUtility.WizardAvailableJava() Then
					m_content = MakePageWizInstallJava()
				Else
					m_content = MakePagePackageView()
				End If

			Case "wizchangeactivex"
				If siGlobs.objUtility.WizardAvailableActiveX() Then
					m_content = MakePageWizChangeActiveX()
				Else
					m_content = MakePagePackageView()
				End If

			Case "wizinstallactivex"
				If siGlobs.objUtility.WizardAvailableActiveX() Then
					' Arg04 and Arg05 go into the page as class ID and object name only after
					' IsValidActiveXWizardInfo accepts them; otherwise the package view is
					' shown.
					If SILUtility.IsValidActiveXWizardInfo(siGlobs.Arg04, siGlobs.Arg05) Then
						m_content = MakePageWizInstallActiveX(siGlobs.Arg04, siGlobs.Arg05)
					Else
						m_content = MakePagePackageView()
					End If
				Else
					m_content = MakePagePackageView()
				End If

			Case "wizchangejs"
				If siGlobs.objUtility.WizardAvailableJS() Then
					m_content = MakePageWizChangeJS()
				Else
					m_content = MakePagePackageView()
				End If

			' Unknown form names, such as an unexpected Arg12, end here with warning 20270.
			Case Else
				SetWarningStatus(siGlobs.objI11N.GetMsg(20270))
				m_content = MakePagePackageView()

		End Select
	End Sub

	Private Sub MakeHeader()
		Dim sHeader As String

		' If the user signed off, then for viewability reasons pretend for a moment that the
		' security model won't consider the guest user to be "anonymous" so the "Sign Off" link appears

		Dim DoSignOff As Boolean = m_foundactivesession AndAlso siGlobs.objUser.IsAnonymous() AndAlso siGlobs.OrgID = m_sessioninstid

		' The Sign Off link needs a non-anonymous permission. Permission is set to 5 only
		' while the header XML is built, and is set to 4 right after.
		If DoSignOff Then ' temporary change to ensure the SignOff link is displayed
			siGlobs.objUser.Permission = 5
		End If

		sHeader = SILUtility.MakeTag("root", MakeStandards(), siGlobs.objUser.XMLIdentity(""))

		If DoSignOff Then ' un-do the temporary change to siGlobs.objUser.Permission
			siGlobs.objUser.Permission = 4
		End If

		m_header = siGlobs.objUtility.XMerge(sHeader, "guestheader.xsl")
	End Sub

	Private Function MakePageHTML() As String
		Dim sHTML As String

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			SILUtility.MakeTag("LayoutWidth", siGlobs.objUser.InstLayoutWidth),
			SILUtility.MakeTag("LayoutWidthUnit", siGlobs.objUser.InstLayoutWidthUnit),
			SILUtility.MakeTag("LayoutAlignment", siGlobs.objUser.InstLayoutAlignment),
			SILUtility.MakeCDataTag("BodyOnLoadCode", GetOnLoadCode()),
			SILUtility.MakeCDataTag("Header", m_header),
			SILUtility.MakeCDataTag("Status", m_status),
			SILUtility.MakeCDataTag("Content", m_content))
		Return siGlobs.objUtility.XMerge(sHTML, "guestaccessmain.xsl")
	End Function

	''' <summary>
	''' Frame-breaking code comes first, then pageLoaded, then page-specific code. m_onloadcode
	''' is set by the MakePage functions, so this must run after DisplayFreshData.
	''' </summary>
	Private Function GetOnLoadCode() As String
		Dim OnLoadCode As String = String.Empty

		Try
			OnLoadCode = SILUtility.DelimitAppend(OnLoadCode, "if(top!=self)top.location.href=location.href", ";")
		Catch
		End Try
		' the framework will set pageLoaded based on the popup state
		OnLoadCode = SILUtility.DelimitAppend(OnLoadCode, "try{ pageLoaded=true; } catch(e) {}", ";")
		If m_onloadcode <> String.Empty Then
			OnLoadCode = SILUtility.DelimitAppend(OnLoadCode, m_onloadcode, ";")
		End If

		Return OnLoadCode
	End Function

	Private Function MakePagePackageCompose() As String
		Dim sXML As String
		Dim AttachList As String
		Dim sPkgInfoMsg As String
		Dim sHTML As String

		' For secmsgpost, PerformAction has already cleaned Arg04, so it is cleaned here only
		' for other transactions.
		If siGlobs.Transaction <> "secmsgpost" Then
			siGlobs.Arg04 = CleanedMessage.GetCleanedValue(siGlobs.Arg04, True)
		End If

		' With JavaScript, line breaks become <br/> and single quotes are escaped with a
		' backslash. A body from the WYSIWYG editor (Opt12 = "1") has its line breaks
		' flattened first: "a" CRLF "b" becomes "a b", while from the plain editor it becomes
		' "a<br/>b".
		If siGlobs.objUser.JavascriptEnabled Then
			If siGlobs.Opt12 = "1" Then
				siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "MakePagePackageCompose: coming from the WYSIWYG editor")
				siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(13) & ChrW(10), " ")
				siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(13), String.Empty)
				siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(10), String.Empty)
			End If
			siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(13) & ChrW(10), "<br/>")
			siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(13), "<br/>")
			siGlobs.Arg04 = Replace(siGlobs.Arg04, ChrW(10), "<br/>")
			siGlobs.Arg04 = Replace(siGlobs.Arg04, "'", "\'")
		Else
			' Without JavaScript, HTML is turned back into plain line breaks. The leading <p>
			' and every </p> are removed before the remaining <p> tags become blank lines, so
			' "<p>one</p><p>two</p>" ends as "one", CRLF CRLF, "two".
			siGlobs.Arg04 = Regex.Replace(siGlobs.Arg04, "<br/?>", ChrW(13) & ChrW(10), RegexOptions.IgnoreCase)
			siGlobs.Arg04 = Regex.Replace(siGlobs.Arg04, "^\s*<p>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
			siGlobs.Arg04 = Regex.Replace(siGlobs.Arg04, "</p>", "", RegexOptions.IgnoreCase)
			siGlobs.Arg04 = Regex.Replace(siGlobs.Arg04, "</?p/?>", ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10), RegexOptions.IgnoreCase)
			If m_isreply Then
				siGlobs.Arg04 = SILUtility.StripTags(siGlobs.Arg04, "")
			End If
		End If

		sPkgInfoMsg = String.Empty
		If m_pkginfo.IsSelfProvisioned Then
			sPkgInfoMsg = SILUtility.MakeTag("SelfProvisionEmail", m_pkginfo.EmailAddr) & SILUtility.MakeTag("SelfProvisionRecips", m_pkginfo.SelfProvisionedRecips)
		Else
			sPkgInfoMsg = siGlobs.objEngine.msgEngine.MsgGetMessageInfo(m_pkginfo.PkgID, "", "", True, False)
		End If

		' Opt09 must be numeric; anything else gets a fresh ID from FileMakeNewID, which is
		' sent back as TempPackageID.
		If siGlobs.Opt09 = "" OrElse Not IsNumeric(siGlobs.Opt09) Then
			siGlobs.Opt09 = siGlobs.objEngine.fileEngine.FileMakeNewID()
		End If

		AttachList = siGlobs.objEngine.msgEngine.MsgMakeAttachmentListXML(siGlobs.Arg09, "", siGlobs.Opt09)

		m_onloadcode = "try{ SetObjectHTMLAccount(); } catch(e) {}; try{ SetObjectHTMLAttach(); } catch(e) {}"

		' Bit 1 of InstPackageFlags feeds PackageTypeAllowChange and bit 0 feeds SecureBody.
		sXML = SILUtility.MakeTag("root",
			MakeStandards(),
			MakePassThrough(),
			siGlobs.objUser.XMLIdentity(""),
			sPkgInfoMsg,
			AttachList,
			SILUtility.MakeTag("TempPackageID", siGlobs.Opt09),
			SILUtility.MakeTag("url", SILUtility.XHTMLClean(siGlobs.MyRequest.ServerVariables.Get("URL"), True)),
			SILUtility.MakeTag("IsSelfProvisioned", IIf(m_pkginfo.IsSelfProvisioned, "1", "0")),
			SILUtility.MakeTag("PackageTypeAllowChange", IIf(SILUtility.BitIsSet(siGlobs.objUser.InstPackageFlags, 1), "1", "0")),
			SILUtility.MakeTag("SecureBody", SILUtility.BoolToStr(SILUtility.BitIsSet(siGlobs.objUser.InstPackageFlags, 0))),
			siGlobs.objEngine.GetWizardXML(),
			siGlobs.objEngine.GetJSWizardEnabledXML(),
			siGlobs.objEngine.GetWizardStatusXML(False, True))

		sHTML = siGlobs.objUtility.XMerge(sXML, "guestpkgcompose.xsl")

		Return sHTML
	End Function

	Private Function MakePagePackageView() As String
		Dim sXML As String
		Dim sHTML As String

		siGlobs.Arg11 = "pkgview"
		m_onloadcode = "try{ SetObjectHTMLAccount(); } catch(e) {}; try{ SetDownloadAttachmentsDivIfWizard(); } catch(e) {}"
		sXML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			siGlobs.objEngine.msgEngine.MsgGetMessageForGuest(m_accesscode, True),
			siGlobs.objEngine.GetWizardXML(),
			siGlobs.objEngine.GetWizardStatusXML(False, True))

		' ErrorCode is read after every engine call in the XML above. An error from any of
		' them leaves the content empty and shows the error as a warning.
		If siGlobs.objEngine.ErrorCode = 0 Then
			sHTML = siGlobs.objUtility.XMerge(sXML, "guestpkgview.xsl")
		Else
			SetWarningStatus(siGlobs.objEngine.ErrorDescription)
			sHTML = String.Empty
		End If

		Return sHTML
	End Function

	Private Function MakePagePromptAccessCode() As String
		Dim sXML As String
		Dim sHTML As String

		m_onloadcode = "try{ FirstFieldFocus(); } catch(e) {}"
		sXML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""))

		sHTML = siGlobs.objUtility.XMerge(sXML, "guestpromptaccesscode.xsl")

		Return sHTML
	End Function

	Private Function MakePagePromptPassword() As String
		Dim sXML As String
		Dim sHTML As String
		Dim sPkgInfoMsg As String

		sPkgInfoMsg = String.Empty
		' A package that is not self-provisioned must have message info. If none comes back,
		' the access-code prompt is shown instead, with the engine's error.
		If Not m_pkginfo.IsSelfProvisioned Then
			sPkgInfoMsg = siGlobs.objEngine.msgEngine.MsgGetMessageInfo(m_pkginfo.PkgID, "", "", True, False)
			If sPkgInfoMsg = String.Empty Then
				SetWarningStatus(siGlobs.objEngine.ErrorDescription)
				Return MakePagePromptAccessCode()
			End If
		End If

		m_onloadcode = "try{ FirstFieldFocus(); } catch(e) {}"
		sXML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			sPkgInfoMsg,
			SILUtility.MakeTag("IsSelfProvisioned", IIf(m_pkginfo.IsSelfProvisioned, "1", "0")))

		sHTML = siGlobs.objUtility.XMerge(sXML, "guestpromptpassword.xsl")

		Return sHTML
	End Function

	Private Function MakePageSelfProvisionDone() As String
		Dim sXML As String
		Dim sHTML As String

		sXML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			SILUtility.MakeTag("PackageSent", IIf(m_pkgsent, "1", "0")),
			SILUtility.MakeTag("GuestAccessSelfProvisionType", siGlobs.objUser.InstGuestAccessSelfProvisionType),
			SILUtility.MakeTag("HumanTarget", "human.aspx?r=" & siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString))

		sHTML = siGlobs.objUtility.XMerge(sXML, "guestselfprovisiondone.xsl")

		Return sHTML
	End Function

	' CoWizard functions
	Private Function MakePageWizInitial() As String
		Dim sHTML As String
		Dim WizStatusXML As String

		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			WizStatusXML)

		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizinitial3.xsl")

		Return sHTML
	End Function

	Private Function MakePageWizChangeJava() As String
		Dim sHTML As String
		Dim WizStatusXML As String

		m_onloadcode = "try{ SetHTMLWizChangeJava(); } catch(e) {};"
		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			WizStatusXML)

		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizchangejava.xsl")

		Return sHTML
	End Function

	Private Function MakePageWizInstallJava() As String
		Dim sHTML As String
		Dim WizStatusXML As String

		m_onloadcode = "try{ JavaInstallPart1(); } catch(e) {};"
		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			WizStatusXML)

		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizinstalljava.xsl")

		Return sHTML
	End Function

	Private Function MakePageWizChangeActiveX() As String
		Dim sHTML As String
		Dim WizStatusXML As String

		m_onloadcode = "try{ SetHTMLWizChangeActiveX(); } catch(e) {};"
		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			WizStatusXML)

		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizchangeactivex.xsl")

		Return sHTML
	End Function

	Private Function MakePageWizInstallActiveX(WizClassID As String, WizObjectName As String) As String
		Dim sHTML As String
		Dim WizStatusXML As String

		m_onloadcode = "try{ SetHTMLWizInstallActiveX(); } catch(e) {};"
		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			SILUtility.MakeTag("ObjectClassID", WizClassID),
			SILUtility.MakeTag("ObjectName", WizObjectName),
			WizStatusXML)
		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizinstallactivex.xsl")
		Return sHTML
	End Function

	Private Function MakePageWizChangeJS() As String
		Dim sHTML As String
		Dim WizStatusXML As String

		m_onloadcode = "try{ SetHTMLWizChangeJS(); } catch(e) {};"
		WizStatusXML = siGlobs.objEngine.GetWizardStatusXML(False, True)

		sHTML = SILUtility.MakeTag("root",
			MakeStandards(),
			siGlobs.objUser.XMLIdentity(""),
			WizStatusXML)
		sHTML = siGlobs.objUtility.XMerge(sHTML, "wizchangejs.xsl")
		Return sHTML
	End Function

	''' <summary>
	''' m_pkgsent and m_gotoselfprovisiondone are kept, so the done page can still report a send
	''' after the reset. m_temppkginfo is also left as it is.
	''' </summary>
	Private Sub ClearVariables()
		m_foundactivesession = False
		m_sessionfromdb = False
		m_sessioninstid = String.Empty
		m_accesscode = String.Empty
		m_validationcode = String.Empty
		m_pkginfo = New SILGuestPackageInfo(siGlobs)
	End Sub

	''' <summary>
	''' Only non-empty session values are restored, and each key is removed afterwards so a
	''' draft is restored once. Names other than MyArgs_Arg01 to MyArgs_Arg12 return without
	''' touching the session.
	''' </summary>
	Private Sub CheckForArgInSession(ByVal ArgName As String)
		Dim msgArg As String
		If Not ArgName Is Nothing Then
			msgArg = siGlobs.objSession.GetValue(ArgName)
			If Not msgArg Is Nothing AndAlso Len(msgArg) > 0 Then
				Select Case ArgName
					Case "MyArgs_Arg01" : siGlobs.Arg01 = msgArg
					Case "MyArgs_Arg02" : siGlobs.Arg02 = msgArg
					Case "MyArgs_Arg03" : siGlobs.Arg03 = msgArg
					Case "MyArgs_Arg04" : siGlobs.Arg04 = msgArg
					Case "MyArgs_Arg05" : siGlobs.Arg05 = msgArg
					Case "MyArgs_Arg06" : siGlobs.Arg06 = msgArg
					Case "MyArgs_Arg07" : siGlobs.Arg07 = msgArg
					Case "MyArgs_Arg08" : siGlobs.Arg08 = msgArg
					Case "MyArgs_Arg09" : siGlobs.Arg09 = msgArg
					Case "MyArgs_Arg10" : siGlobs.Arg10 = msgArg
					Case "MyArgs_Arg11" : siGlobs.Arg11 = msgArg
					Case "MyArgs_Arg12" : siGlobs.Arg12 = msgArg
					Case Else : Exit Sub
				End Select
				siGlobs.objSession.RemoveValue(ArgName)
			End If
		End If
	End Sub
End Class
