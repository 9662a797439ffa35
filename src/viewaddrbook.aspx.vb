' Unless RedirectIfPathInfo has already answered the request, writes the HTML returned by
' SILViewAddrBook.GetHTML as the whole page body.
Imports System
Imports System.Web
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILUtility

Public Class viewaddrbook
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then Exit Sub

        Dim objViewAddrBook As SILViewAddrBook
        objViewAddrBook = New SILViewAddrBook
        Response.Write(objViewAddrBook.GetHTML(Request, Response, Session, Application))

    End Sub

End Class
