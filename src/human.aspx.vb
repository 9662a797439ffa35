' Writes the HTML produced by SILHuman.GetHumanHTMLNew from the request, response, session and
' application as the whole page body.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILUtility

Imports ValvoVex.DMZ.ClassLib.SILDebug
Imports ValvoVex.DMZ.ClassLib.SILConst
Imports ValvoVex.DMZ.ClassLib.SILGlobals

Public Class human
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A True result means the response was already handled, so nothing more is written.
        If RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then Exit Sub

        Dim objHuman As SILHuman
        objHuman = New SILHuman
        Response.Write(objHuman.GetHumanHTMLNew(Request, Response, Session, Application))

    End Sub

End Class
