' Writes binary content prepared by SILView.Main to the response. It sets the content type and,
' when they are supplied, the Content-Length and Content-Disposition headers. When the memory
' stream is empty, this page sets no type, headers or body. ToArray copies the stream's whole
' contents regardless of its current position.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.IO
Imports System.Web.UI

Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib.SILUtility


Public Class ViewFile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim siV As SILView
        siV = New SILView
        siV.Main(Request, Response, Session, Me.Page)
        If siV.MemStream.Length > 0 Then
            Response.ContentType = siV.ContentType

            ' only send a content-length when one is given
            If siV.HeaderContentLength <> String.Empty Then _
               Response.AddHeader("Content-Length", siV.HeaderContentLength)
            ' Add 'content-disposition: inline; filename=...'
            If siV.HeaderContentDisposition <> String.Empty Then _
               Response.AddHeader("Content-Disposition", siV.HeaderContentDisposition)

            ' "stream it straight"-ish:
            Response.BinaryWrite(siV.MemStream.ToArray())
        End If
    End Sub
End Class
