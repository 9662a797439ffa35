Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.WebApp.Features

''' <summary>
''' The common sign-on page (human.aspx, humancc.aspx): the sign-on form of the organisation, the
''' sign-on (by password, or by a registered client certificate), the page of the signed-on user,
''' sign-off, and the status a redirect left in the session (MyStatus), shown once.
''' </summary>
Partial Public Class SILHuman

  Private siGlobs As SILGlobals

  ''' <summary>Keeps a warning for the sign-on page to show on its next display.</summary>
  Public Shared Sub SetWarningStatusInSession(session As SILHttpSessionWrapper, message As String)
    session.SetValue("MyStatus", New SILUtility().MakeStatusHTML("Warning", message, "", ""))
  End Sub

  Public Function GetHumanHTMLNew(ByRef request As HttpRequest, ByRef response As HttpResponse, ByRef session As HttpSessionState, ByRef application As HttpApplicationState) As String
    siGlobs = New SILGlobals()
    siGlobs.InitGlobals(request, response, session, application)
    siGlobs.InitVariables(True)
    siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    siGlobs.AspName = "Human:"
    Try
      siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- human.aspx starting ------------------------")
      siGlobs.GetIncomingVariables()
      siGlobs.LoadArgumentsFromSessionIfNeeded()
      If siGlobs.LoginName = "" Then siGlobs.LoginName = siGlobs.RequestValue("Username")
      siGlobs.GetOrgID("")
      Dim lang As String = siGlobs.GetLangCode()
      If lang <> "" Then siGlobs.objI11N.SetLang(lang)
      siGlobs.ReadRegistryHuman()

      Dim status As String = siGlobs.objSession.GetValue("MyStatus")
      siGlobs.objSession.RemoveValue("MyStatus")
      ResumeSession()
      Select Case siGlobs.Transaction.ToLower()
        Case "signon"
          status = Signon()
        Case "signoff"
          status = Signoff()
      End Select

      response.Cookies("siLockLongTermInstID").Value = siGlobs.OrgID
      response.Cookies("siLockLongTermInstID").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)
      siGlobs.SetHTTPToNoCaching()
      siGlobs.SetHTTPSecurityHeaders()
      Return MakePage(status)
    Finally
      siGlobs.CleanupVariables()
    End Try
  End Function

  ''' <summary>Continues the session's signed-on user, else acts as the organisation's anonymous user.</summary>
  Private Sub ResumeSession()
    Dim name As String = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId)
    If name <> "" AndAlso name <> "Guest" AndAlso siGlobs.objUser.ActAs(name, "", 1, -1) Then
      siGlobs.objUser.SetIPAddress(siGlobs.objSession.GetValue("MyIPAddress"))
      siGlobs.objUser.UpdateSession()
      siGlobs.OrgID = CStr(siGlobs.objUser.InstID)
    Else
      siGlobs.objUser.ActAsAnonymousInInst(CInt(siGlobs.OrgID))
    End If
  End Sub

  ''' <summary>Signs on with the posted name and password (or the client certificate); answers the status to show.</summary>
  Private Function Signon() As String
    If Not siGlobs.objUser.IsAnonymous() Then siGlobs.objUser.RemoveSession()
    If siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, siGlobs.Password, False, siGlobs.OrgID, "", 1, -1, "", False, False) Then
      siGlobs.objSession.ReIssueNewSessionID()
      siGlobs.objUser.LogSignon(siGlobs.objUser.Username, "", False)
      siGlobs.OrgID = CStr(siGlobs.objUser.InstID)
      Return ""
    End If
    Return siGlobs.objUtility.MakeStatusHTML("Warning", siGlobs.objUser.ErrorDescription, "", "")
  End Function

  Private Function Signoff() As String
    If siGlobs.objUser.IsAnonymous() Then Return ""
    Dim instID As Integer = siGlobs.objUser.InstID
    siGlobs.objUser.LogSignoff(siGlobs.objUser.Username, siGlobs.objUser.IPAddress)
    Dim samlLogout = MakeSAMLLogoutRequest()
    siGlobs.objUser.RemoveSession()
    siGlobs.objUser.ActAsAnonymousInInst(instID)
    If samlLogout IsNot Nothing AndAlso samlLogout.SendLogoutRequestAsync() Then siGlobs.MyResponse.End()
    Return siGlobs.objUtility.MakeStatusHTML("Info", siGlobs.objI11N.GetMsg(21000), "", "")
  End Function

  ''' <summary>The sign-on form or the signed-on user's page, through human.xsl.</summary>
  Private Function MakePage(status As String) As String
    Dim page As String = siGlobs.MyRequest.FilePath.Substring(siGlobs.MyRequest.FilePath.LastIndexOf("/") + 1)
    Dim doc As New XmlDocument()
    doc.LoadXml(SILUtility.MakeTag("root",
      SILUtility.MakeTag("Target", SILUtility.XHTMLClean(page)),
      SILUtility.MakeTag("OrgID", SILUtility.XHTMLClean(siGlobs.OrgID)),
      SILUtility.MakeTag("LoginName", SILUtility.XHTMLClean(siGlobs.LoginName)),
      SILUtility.MakeTag("Arg06", SILUtility.XHTMLClean(siGlobs.Arg06)),
      SILUtility.MakeTag("Arg12", SILUtility.XHTMLClean(siGlobs.Arg12)),
      SILUtility.MakeTag("Status", SILUtility.XHTMLClean(status)),
      siGlobs.objUser.XMLIdentity("")))
    doc.DocumentElement.AppendChild(Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService.Instance.GetAllFeaturesXml(doc))
    Return siGlobs.objUtility.XMerge(doc.OuterXml, "human.xsl")
  End Function

End Class
