' Delegates the whole request to SILMachine2.Machine2Main with the request, response, session and
' application objects; the page writes nothing itself.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility



Public Class machine2
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim siV As SILMachine2
        siV = New SILMachine2
        siV.Machine2Main(Request, Response, Session, Application)

    End Sub

End Class
