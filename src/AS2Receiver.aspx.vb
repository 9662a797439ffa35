' Passes the request, response, session and application objects to SILAS2Receiver.Main, which does
' all the work.
Imports System.Web
Imports System.Web.UI

Public Class AS2Receiver
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim siV As SILAS2Receiver = New SILAS2Receiver()
        Call siV.Main(Request, Response, Session, Application)

    End Sub
End Class
