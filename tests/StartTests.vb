Imports System.IO
Imports Xunit

Public Class StartTests

  <Fact>
  Public Sub AFailingPageComesBackAsTheProgramsExceptionPage()
    ' No scheme 999: the page's class throws, and Application_Error writes the program's page.
    Dim body As String = Web.Text(New Web().Get("/ColorSchemePreview.aspx?arg1=999&arg2=1"))
    Assert.Contains("<h1>An error has occurred</h1>", body)
    ' So does a request without session state, such as one for a missing image.
    Assert.Contains("<h1>An error has occurred</h1>", Web.Text(New Web().Get("/images/nosuch.png")))
  End Sub

  <Fact>
  Public Sub ApplicationStartParsedBothAssembliesAndRanTheOwinStartup()
    Call New Web().Get("/ColorSchemePreview.aspx?arg1=1&arg2=1")
    Dim log As String = File.ReadAllText(Path.Combine(Web.Root, "src", "App_Data", "data", "logs", "debug.log"))
    Assert.Contains("parsed assembly ValvoVex.DMZ.ClassLib", log)
    Assert.Contains("parsed assembly ValvoVex.DMZ.WebApp, 1 feature toggle(s)", log)
    ' InjectedRegistrations' start-up has a friendly name: it runs only where owin:appStartup names it.
    Assert.Contains("ran ValvoVex.DMZ.WebApp.OwinStartup.Configuration", log)
  End Sub

End Class
