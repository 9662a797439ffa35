Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility

Imports System.Web.HttpRequest
Imports System.Web.Configuration
Imports System.Web.HttpRuntime
Imports System.Web.HttpContext


Public Class machine
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim siV As SILMachine

        siV = New SILMachine

        ' Set the content type here so that it matches the content type in the response XML header.
        Response.ContentType = "text/xml"
        ' The charset comes from SILMachine.OutputEncoding and is set before MachineMain runs.
        Response.Charset = siV.OutputEncoding.WebName

        ' XMLResult is read only after MachineMain has filled it.
        siV.MachineMain(Request, Response, Session, Application)
        Response.Write(siV.XMLResult)
    End Sub

End Class
