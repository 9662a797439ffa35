Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility


Public Class machinecc
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim siV As SILMachine
        siV = New SILMachine
        ' Same flow as machine.aspx, but no Charset is set.
        Response.ContentType = "text/xml"
        ' MachineMain takes the request, response, session and application objects and leaves its
        ' output in XMLResult, so it must run before that property is read.
        siV.MachineMain(Request, Response, Session, Application)
        ' The result is written unchanged and is served under the text/xml content type set above.
        Response.Write(siV.XMLResult)
    End Sub

End Class
