Imports Microsoft.Owin
Imports ValvoVex.DMZ.Core.Session

<Assembly: OwinStartupAttribute("InjectedRegistrations", GetType(InjectedRegistrations))>
Partial Class InjectedRegistrations
    ''' <summary>
    ''' Receives the OWIN application builder and adds nothing to it, since the body is empty.
    ''' </summary>
    Private Shared Sub UserInfoOwinConfiguration(app As Owin.IAppBuilder)
    End Sub
End Class
