' Passes the request, response, session and application objects to SILWebPost.Main, which produces
' the response; this page adds no output of its own.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility
Imports ValvoVex.DMZ.ClassLib.SILDebug
Imports ValvoVex.DMZ.ClassLib.SILConst

Public Class webpost
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim siV As SILWebPost
        siV = New SILWebPost

        siV.Main(Request, Response, Session, Application)

    End Sub

End Class
