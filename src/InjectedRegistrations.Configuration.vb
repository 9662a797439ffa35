Partial Class InjectedRegistrations
    ''' <summary>
    ''' Hands the OWIN app builder on to UserInfoOwinConfiguration, its only step.
    ''' </summary>
    Public Sub Configuration(app As Owin.IAppBuilder)
        UserInfoOwinConfiguration(app)
    End Sub
End Class
