Imports System.IO
Imports Xunit

Public Class StartTests

  <Fact>
  Public Sub AFailingPageComesBackAsTheProgramsExceptionPage()
    ' No scheme 999: the page's class throws, and Application_Error writes the program's page.
    Dim body As String = Web.Text(New Web().Get("/ColorSchemePreview.aspx?arg1=999&arg2=1"))
    Assert.Contains("<h1>An error has occurred</h1>", body)
  End Sub

  <Fact>
  Public Sub ApplicationStartParsedBothAssembliesAndRanBothOwinStartups()
    Call New Web().Get("/ColorSchemePreview.aspx?arg1=1&arg2=1")
    Dim log As String = File.ReadAllText(Path.Combine(Web.Root, "src", "App_Data", "data", "logs", "debug.log"))
    Assert.Contains("parsed assembly ValvoVex.DMZ.ClassLib", log)
    Assert.Contains("parsed assembly ValvoVex.DMZ.WebApp, 1 feature toggle(s)", log)
    Assert.Contains("ran ValvoVex.DMZ.WebApp.InjectedRegistrations.Configuration", log)
    Assert.Contains("ran ValvoVex.DMZ.WebApp.OwinStartup.Configuration", log)
  End Sub

End Class
