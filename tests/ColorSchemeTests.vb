Imports System.IO
Imports Xunit

Public Class ColorSchemeTests

  <Fact>
  Public Sub PreviewShowsTheSchemeAndTheLogosFoundOnDisk()
    ' The page shows the logo as a site path only when this file exists, so the test writes it
    ' before the request and deletes it in the Finally block, leaving no logo on disk for later
    ' tests.
    Dim logo As String = Path.Combine(Web.Root, "src", "images", "InstLogos", "logobig_1.png")
    File.WriteAllBytes(logo, New Byte() {137, 80, 78, 71})
    Try
      Dim body As String = Web.Text(New Web().Get("/ColorSchemePreview.aspx?arg1=1&arg2=1"))
      Assert.Contains("<span id=""schemename"">Standard</span>", body)
      Assert.Contains("<span id=""stylesheet"">standard.css</span>", body)
      Assert.Contains("<span id=""logo"">/images/InstLogos/logobig_1.png</span>", body)
      ' None on disk: the bare .gif name.
      Assert.Contains("<span id=""logoright"">logoright_1.gif</span>", body)
    Finally
      File.Delete(logo)
    End Try
  End Sub

End Class
