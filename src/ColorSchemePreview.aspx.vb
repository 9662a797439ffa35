' Fills six Literal controls for a colour-scheme preview: three logo image URLs found on disk for
' the institution id in arg2, a bullet image URL, and the scheme's name and stylesheet read from
' the SCHEMES table for the scheme id in arg1. Page_Load first lets RedirectIfPathInfo end the
' request, and only otherwise calls SetLiterals. SetLiterals builds and initialises a SILGlobals
' from the request objects before reading anything, because the database wrapper and debug log it
' uses come from that object.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.SILUtility
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.SystemSettings
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class ColorSchemePreview
    Inherits System.Web.UI.Page

    Private Sub SetLiterals()

        Dim siGlobs As SILGlobals
        Dim instid As String
        Dim schemeid As String
        Dim scheme As SILDictionary(Of String, String)
        Dim allimages As String()
        Dim allimagesfolder As String
        Dim allimagesprepend As String

        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(Request, Response, Session, Application)
        siGlobs.InitVariables(True)

        ' Both query arguments go through RemoveHarmfulXSSChars and then XHTMLClean before they
        ' are used in file search patterns, the SQL text and the log.
        schemeid = XHTMLClean(RemoveHarmfulXSSChars(Request("arg1")), True)
        instid = XHTMLClean(RemoveHarmfulXSSChars(Request("arg2")), True)

        ' allimagesfolder is the physical directory that is searched, and allimagesprepend is the
        ' matching virtual path placed before any file name found there.
        allimagesfolder = FileUtility.ConcatDirs(WebRoot, "images", "InstLogos")
        allimagesprepend = WebVirtualDir & "/images/InstLogos/"

        ' The pattern accepts any extension. For example, instid 7 searches for "logobig_7.*", and
        ' if several files match, the first entry returned is used. If none match, the literal
        ' gets the bare name with a gif extension and no virtual folder prefix.
        allimages = System.IO.Directory.GetFiles(allimagesfolder, String.Format("logobig_{0}.{1}", instid, "*"), SearchOption.TopDirectoryOnly)
        If allimages.Length > 0 Then
            LitLogoFilename.Text = allimagesprepend & New System.IO.FileInfo(allimages(0)).Name
        Else
            LitLogoFilename.Text = String.Format("logobig_{0}.{1}", instid, "gif")
        End If

        allimages = System.IO.Directory.GetFiles(allimagesfolder, String.Format("logoright_{0}.{1}", instid, "*"), SearchOption.TopDirectoryOnly)
        If allimages.Length > 0 Then
            LitRightLogoFilename.Text = allimagesprepend & New System.IO.FileInfo(allimages(0)).Name
        Else
            LitRightLogoFilename.Text = String.Format("logoright_{0}.{1}", instid, "gif")
        End If

        allimages = System.IO.Directory.GetFiles(allimagesfolder, String.Format("headerbg_{0}.{1}", instid, "*"), SearchOption.TopDirectoryOnly)
        If allimages.Length > 0 Then
            LitHeaderBGLogoFilename.Text = allimagesprepend & New System.IO.FileInfo(allimages(0)).Name
        Else
            LitHeaderBGLogoFilename.Text = String.Format("headerbg_{0}.{1}", instid, "gif")
        End If

        ' The bullet URL always ends in .gif and is not checked against the disk.
        LitBulletFilename.Text = allimagesprepend & "Bullet_" & instid & ".gif"

        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ColorSchemePreview.aspx: SchemeID: " & schemeid & " InstID:" & instid)
        ' Single quotes in schemeid are doubled before it goes into the SQL string literal, so O'X
        ' becomes O''X. The returned row is a dictionary read by column name below.
        scheme = siGlobs.objWrap.DoReadQueryRow("SELECT Name,Stylesheet FROM SCHEMES WHERE ID='" & Replace(schemeid, "'", "''") & "';", True)

        LitStyleSheetName.Text = scheme("Name")
        LitStyleSheetFilename.Text = scheme("Stylesheet")

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A True result means the response has already been handled, so the literals are left
        ' unset.
        If RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then Exit Sub

        Call SetLiterals()
    End Sub

    Protected WithEvents LitStyleSheetName As System.Web.UI.WebControls.Literal
    Protected WithEvents LitStyleSheetFilename As System.Web.UI.WebControls.Literal
    Protected WithEvents LitHeaderBGLogoFilename As System.Web.UI.WebControls.Literal
    Protected WithEvents LitLogoFilename As System.Web.UI.WebControls.Literal
    Protected WithEvents LitRightLogoFilename As System.Web.UI.WebControls.Literal
    Protected WithEvents LitBulletFilename As System.Web.UI.WebControls.Literal

End Class
