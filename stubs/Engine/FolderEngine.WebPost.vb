' STAND-IN for the product's back-end engine: the folder engine's web-post members (banner images
' under the web root; new-post notices recorded in the notices table rather than mailed).
Imports System.IO
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FolderEngine

    Private Function BannerFile(folderID As Integer) As String
      Dim dir As String = Path.Combine(SystemSettings.WebRoot, "images", "FolderBanners")
      If Not Directory.Exists(dir) Then Return Nothing
      Return Directory.GetFiles(dir, "banner_" & folderID & ".*").FirstOrDefault()
    End Function

    Public Function FolderBannerExists(folderID As Integer) As Boolean
      Return BannerFile(folderID) IsNot Nothing
    End Function

    ''' <summary>The URL path of the folder's banner image.</summary>
    Public Function FolderBannerPath(folderID As Integer) As String
      Dim file As String = BannerFile(folderID)
      If file Is Nothing Then Return ""
      Return SystemSettings.WebVirtualDir & "/images/FolderBanners/" & Path.GetFileName(file)
    End Function

    ''' <summary>
    ''' The notices of a new web post: the poster's reply (subject and message) from the primary
    ''' folder, when the poster gave a valid address. They are recorded in the notices table.
    ''' </summary>
    Public Sub FolderSendImmediateNewWebPostNotes(folderID As String, fileID As Integer, email As String, formXML As String, subject As String, message As String, isPrimary As Boolean)
      If isPrimary AndAlso siGlobs.objUtility.isValidEmail(email, False) Then
        siGlobs.objWrap.Execute("INSERT INTO notices (FolderID, FileID, Recipient, Subject, Body) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                CInt(folderID), fileID, email.Trim(), If(subject, ""), If(message, ""))
      End If
    End Sub

  End Class

End Namespace
