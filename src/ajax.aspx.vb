''' <summary>
''' Page that writes the result of SILAjax.GetResponse, passing it the request, response, session
''' and application objects.
''' </summary>
Public Class ajax
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
    Dim ajaxHandler As New SILAjax()
    Response.Write(ajaxHandler.GetResponse(Request, Response, Session, Application))
  End Sub

End Class
