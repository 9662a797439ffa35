' Sends a report built by SILDownloadReport as an attachment with its content type and cleaned
' file name. When ErrorCode is non-zero, it instead writes the escaped code and description.
Imports System
Imports System.Web
Imports System.Web.UI
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.SILUtility

Public Class DownloadReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim siV As SILDownloadReport = New SILDownloadReport()
        Dim siG As SILGlobals = Nothing

        Try
            Call siV.Main(siG, Request, Response, Session, MyBase.Page)
            If siV.ErrorCode = 0 Then

                Response.ContentType = siV.ContentType()
                ' The attachment file name comes from GetCleanedReportFilename, which is given the
                ' same siG passed to Main.
                Response.AddHeader("Content-Disposition", MakeContentDispositionAttachmentValue(siV.GetCleanedReportFilename(siG), "attachment"))
                Response.Write(siV.ReportContent)
            Else
                Response.Write("An error occurred: " & ValvoVex.DMZ.ClassLib.SILUtility.XHTMLClean(CStr(siV.ErrorCode), True) & " " & ValvoVex.DMZ.ClassLib.SILUtility.XHTMLClean(siV.ErrorDescription, True))
            End If
        Catch ex As Exception
            ' The exception is logged through siG. The escaped message and stack trace reach the
            ' client only when ShowSystemErrorMessages is "1"; otherwise a fixed notice is
            ' written.
            siG.objDebug.Log(DebugLevels.dlWarning, "DownloadReport.aspx.vb: " & ex.Message)
            If siG.ShowSystemErrorMessages = "1" Then
                Response.Write(SILUtility.XHTMLClean(ex.Message, True))
                Response.Write(SILUtility.XHTMLClean(ex.StackTrace, True))
            Else
                Response.Write("An error has occurred.  See the debug log.")
            End If
        End Try

    End Sub

End Class
