Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.SystemSettings

Public Class humancc
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Same call as human.aspx, but without the RedirectIfPathInfo check first.
        Dim SilHumanCC As SILHuman
        SilHumanCC = New SILHuman
        ' The page's entire output is the string that GetHumanHTMLNew returns, written straight to
        ' the response; the request, response, session and application objects are passed in so
        ' that it can read and set their state itself.
        Response.Write(SilHumanCC.GetHumanHTMLNew(Request, Response, Session, Application))

    End Sub

End Class
