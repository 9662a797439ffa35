Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.IO
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility


Public Class ViewGraph
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim siV As SILGraph
        siV = New SILGraph
        ' Main fills MemStream, ContentType and the optional header values read below.
        siV.Main(Request, Response, Session, Me.Page)
        ' Unlike ViewFile, headers and body are written even when the stream is empty.
        Response.ContentType = siV.ContentType

        ' only send a content-length when one is given
        If siV.HeaderContentLength <> "" Then Response.AddHeader("Content-Length", siV.HeaderContentLength)
        ' Add 'content-disposition: inline; filename=...'
        If siV.HeaderContentDisposition <> "" Then Response.AddHeader("Content-Disposition", siV.HeaderContentDisposition)

        ' "stream it straight"-ish:
        ' (Mono's response stream refuses an empty buffer, so an empty stream writes nothing.)
        If siV.MemStream.Length > 0 Then Response.BinaryWrite(siV.MemStream.ToArray())

    End Sub

End Class
