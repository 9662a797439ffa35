' Runs SILCertToUser.Main to reconcile the client certificate with a user, then redirects to the
' URL it returns, or writes its error description when ErrorCode is non-zero.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.SILUtility

Public Class certtouser
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim V As SILCertToUser
        V = New SILCertToUser
        V.Main(Request, Response, Session, Me.Page)
        If V.ErrorCode = 0 Then
            Dim RedirectUrl As String = V.GetRedirectUrl()
            Dim ThisQueryString As String = String.Empty

            ' orgid is appended first and quiet=1 second, joined with "&". The "?" is added only
            ' when at least one of them was appended; otherwise the redirect URL is used
            ' unchanged.
            If V.OrgID <> String.Empty Then
                ThisQueryString = SILUtility.DelimitAppend(ThisQueryString, "orgid=" & V.OrgID, "&")
            End If

            If V.LoginName <> String.Empty Then
                ThisQueryString = SILUtility.DelimitAppend(ThisQueryString, "quiet=1", "&")
            End If

            If ThisQueryString <> String.Empty Then
                RedirectUrl = RedirectUrl & "?" & ThisQueryString
            End If

            Response.Redirect(RedirectUrl)
        Else
            Response.Write("Error reconciling client certificate: " & V.ErrorDescription)
        End If

    End Sub

End Class
