' Handles application-wide events. At startup it scans two library assemblies for feature
' discovery. On an unhandled error it builds a new globals object, logs the exception, clears it
' and writes an exception page. When a session ends it drops the application entry stored under
' that session's ID.
Imports ValvoVex.DMZ.ClassLib

Public Class GlobalAsax
  Inherits System.Web.HttpApplication

  Public Sub Application_Start(sender As Object, e As EventArgs)
    Dim assemblies As System.Reflection.Assembly() = {GetType(SILGlobals).Assembly, GetType(SILHuman).Assembly}
    For Each featureAssembly As System.Reflection.Assembly In assemblies
      ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService.ParseAssembly(featureAssembly)
    Next
  End Sub

  Public Sub Application_Error(sender As Object, e As EventArgs)
    Dim siteGlobals As New SILGlobals()
    Dim lastError As Exception
    Dim errorPage As String
    ' Context.Session is Nothing where the request has no session state (Session would throw).
    siteGlobals.InitGlobals(Request, Response, Context.Session, Application)
    siteGlobals.InitVariables(True)
    siteGlobals.objUtility.XSLPath = ValvoVex.DMZ.Core.SystemSettings.XSLPathRoot
    siteGlobals.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- Global.asax Application_Error ------------------------")
    siteGlobals.GetOrgID("")
    ' The error must be read before ClearError, which also keeps ASP.NET from rendering its own
    ' error page.
    lastError = Server.GetLastError()
    Server.ClearError()
    siteGlobals.objDebug.LogException(DebugLevels.dlErrors, "Unhandled exception caught by Global.asax Application_Error handler", lastError)
    errorPage = siteGlobals.objUtility.MakeExceptionPage(lastError, "")
    siteGlobals.CleanupVariables()
    siteGlobals.objDebug.Log(DebugLevels.dlEveryCall, "Writing error page " & CStr(errorPage.Length) & " chars")
    ' The given UTF-8 byte sequence is replaced with the "&nbsp;" entity before the page is
    ' written.
    Response.Write(errorPage.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {194, 160}), "&nbsp;"))
  End Sub

  Public Sub Session_End(sender As Object, e As EventArgs)
    ' Session_End is raised only for in-process session state, so other modes never remove this
    ' entry.
    Application.Remove(Session.SessionID)
  End Sub

End Class
