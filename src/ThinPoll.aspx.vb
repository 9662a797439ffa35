' Builds a SILThinPoll from the request, response, session and page, then writes its HTML property
' to the response as the entire page output.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web

Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility

Imports MyForm = System.Web.UI.WebControls

Public Class ThinPoll
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim objThinPoll As New SILThinPoll(Request, Response, Session, Me.Page)
        Response.Write(objThinPoll.HTML)

    End Sub

End Class
