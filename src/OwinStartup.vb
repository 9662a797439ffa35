Imports System.Web
Imports Owin
Imports ValvoVex.DMZ.WebApi

<Assembly: Microsoft.Owin.OwinStartup(GetType(ValvoVex.DMZ.WebApp.OwinStartup), "Configuration")>

''' <summary>
''' The assembly attribute above names this class and its Configuration method as the OWIN entry
''' point.
''' </summary>
Public Class OwinStartup
    'Referencing OwinHttpHandler in the next line makes sure that
    ' the project will automatically load the OwinHttpHandler class
    ' as part of Microsoft.Owin.Host.SystemWeb.
    Public Sub Configuration(app As IAppBuilder)
        ' The variable is never read; only the GetType reference matters.
        Dim forcedToLoadForRouting As Type = GetType(Microsoft.Owin.Host.SystemWeb.OwinHttpHandler)
        ' Pipeline setup is delegated to Startup from ValvoVex.DMZ.WebApi.
        Call New Startup().Configuration(app)
    End Sub
End Class
