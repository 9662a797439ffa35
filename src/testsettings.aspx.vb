Imports System
Imports System.Web
Imports System.Web.UI
Imports ValvoVex.DMZ.ClassLib.SILUtility

Public Class testsettings
    Inherits System.Web.UI.Page

    ''' <summary>Handles the Load event of the Page control</summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Stops with no output when RedirectIfPathInfo returns True.
        If RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then Exit Sub

        Dim settingsPage As SILTestSettings = New SILTestSettings()
        ' The HTML from SILTestSettings is the whole page body.
        Response.Write(settingsPage.ReturnTestResultsHTML(Request, Response, Session, Me.Page))

    End Sub

End Class
