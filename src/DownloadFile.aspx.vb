Imports System
Imports System.Web
Imports System.Web.UI
Imports ValvoVex.DMZ.ClassLib.SILUtility

Public Class DownloadFile
    Inherits System.Web.UI.Page

    ''' <summary>Handles the Load event of the Page control</summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Main fills the three ByRef outputs. An empty container name means this page writes
        ' nothing.
        Dim siV As SILDownload = New SILDownload
        Dim ContainerName As String = Nothing
        Dim FileContentsBuffer As String = Nothing
        Dim MimeField As String = Nothing

        Call siV.Main(Request, Response, Session, Me.Page, FileContentsBuffer, ContainerName, MimeField)

        ' In VB, Nothing compares equal to String.Empty, so an unset container name also skips
        ' output.
        If ContainerName <> String.Empty Then
            Dim ContentType As String = "application/ValvoVex"
            If MimeField <> String.Empty Then
                ' For example, MimeField "x" gives "application/ValvoVex-x".
                ContentType = ContentType & "-" & MimeField
            End If
            Response.ContentType = ContentType
            ' "noattach" sends the content without a Content-Disposition header.
            If ContainerName <> "noattach" Then
                Response.AddHeader("Content-Disposition", MakeContentDispositionAttachmentValue(ContainerName, "attachment"))
            End If
            Response.Write(FileContentsBuffer)

            ' cleanup
            siV.Cleanup(True)
        End If
    End Sub

End Class
