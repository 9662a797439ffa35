''' <summary>
''' Page that passes its request, response, session and application objects to SILDownloadCert.Main
''' on each load.
''' </summary>
Public Class DownloadCert
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
    Dim certDownload As New SILDownloadCert()
    certDownload.Main(Request, Response, Session, Application)
  End Sub

End Class
