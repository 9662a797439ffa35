Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ' The helpers of the guest page (guestaccess.aspx): XML and list text, cookie dates, the CSRF
  ' token and the wizard (transfer plug-in) checks.
  Partial Public Class SILUtility

    Friend siGlobs As SILGlobals

    ''' <summary>&lt;name&gt;&lt;![CDATA[content]]&gt;&lt;/name&gt;; a "]]&gt;" in the content is split across two sections.</summary>
    Public Shared Function MakeCDataTag(name As String, content As String) As String
      Return "<" & name & "><![CDATA[" & If(content, "").Replace("]]>", "]]]]><![CDATA[>") & "]]></" & name & ">"
    End Function

    ''' <summary>The list with the item appended, the delimiter between them only when the list is not empty.</summary>
    Public Shared Function DelimitAppend(list As String, item As String, delimiter As String) As String
      If String.IsNullOrEmpty(list) Then Return item
      Return list & delimiter & item
    End Function

    ''' <summary>The text without its HTML tags, except those named in allowedTags (e.g. "b,i").</summary>
    Public Shared Function StripTags(text As String, allowedTags As String) As String
      If text Is Nothing Then Return ""
      Dim allowed As New List(Of String)(allowedTags.ToLower().Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries))
      Return Regex.Replace(text, "</?([a-zA-Z][a-zA-Z0-9]*)\b[^>]*>",
        Function(m As Match) If(allowed.Contains(m.Groups(1).Value.ToLower()), m.Value, ""))
    End Function

    ''' <summary>A wizard's ActiveX class ID must be a GUID and its object name a plain identifier.</summary>
    Public Shared Function IsValidActiveXWizardInfo(classID As String, objectName As String) As Boolean
      Return Regex.IsMatch(If(classID, ""), "^\{?[0-9A-Fa-f]{8}-([0-9A-Fa-f]{4}-){3}[0-9A-Fa-f]{12}\}?$") AndAlso
        Regex.IsMatch(If(objectName, ""), "^[A-Za-z][A-Za-z0-9_.]{0,99}$")
    End Function

    ''' <summary>The expiry of a long-term cookie: the given number of days from now.</summary>
    Public Function MakeCookieExpireDate(days As Integer) As Date
      Return Date.Now.AddDays(days)
    End Function

    ''' <summary>A date as JavaScript's Date.toUTCString writes it, which cookie expiries use.</summary>
    Public Function FormatDateForJS(value As Date) As String
      Return value.ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss 'GMT'", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The wizard version ("version#class ID#short version", "|" between entries) that is the
    ''' least one the page accepts: the first at or above minWizVersion, the first entry when none
    ''' is asked for.
    ''' </summary>
    Public Function GetMinWizVersionNumeric(minWizVersion As String, versionList As String) As String
      Dim entries As String() = versionList.Split("|"c)
      Dim wanted As Version = Nothing
      If Not Version.TryParse(If(minWizVersion, ""), wanted) Then Return entries(0).Split("#"c)(0)
      For Each entry As String In entries
        Dim ver As String = entry.Split("#"c)(0)
        If New Version(ver) >= wanted Then Return ver
      Next
      Return entries(entries.Length - 1).Split("#"c)(0)
    End Function

    ''' <summary>The session's CSRF token, made at the first call in a session; "" without a session.</summary>
    Public Function GetCT() As String
      If siGlobs Is Nothing OrElse siGlobs.objSession Is Nothing OrElse siGlobs.objSession.Session Is Nothing Then Return ""
      If siGlobs.objSession.GetValue("CsrfToken") = "" Then
        siGlobs.objSession.SetValue("CsrfToken", siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString("x8") & siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString("x8"))
      End If
      Return siGlobs.objSession.GetValue("CsrfToken")
    End Function

    ''' <summary>The ActiveX wizard runs only in Internet Explorer, and not when the browser says NoWiz.</summary>
    Public Function WizardAvailableActiveX() As Boolean
      Return WizardsWanted() AndAlso (siGlobs.AgentBrand = "IE" OrElse siGlobs.AgentBrand = "InternetExplorer")
    End Function

    ''' <summary>The Java wizard is offered where the WizardJava setting allows it.</summary>
    Public Function WizardAvailableJava() As Boolean
      Return WizardsWanted() AndAlso SystemSettings.GetSetting("WizardJava", "0") = "1"
    End Function

    ''' <summary>The JavaScript wizard is offered where the WizardJS setting allows it.</summary>
    Public Function WizardAvailableJS() As Boolean
      Return WizardsWanted() AndAlso SystemSettings.GetSetting("WizardJS", "1") = "1"
    End Function

    ''' <summary>
    ''' The wizard's install page comes first when a plug-in wizard can be had and the browser has
    ''' not yet told (cookie WizardInstalled) that it has one.
    ''' </summary>
    Public Function ShouldSendToWizInitial(forGuest As Boolean) As Boolean
      If Not (WizardAvailableActiveX() OrElse WizardAvailableJava()) Then Return False
      Return siGlobs.MyRequest Is Nothing OrElse siGlobs.MyRequest.Cookies("WizardInstalled") Is Nothing
    End Function

    Private Function WizardsWanted() As Boolean
      If siGlobs Is Nothing Then Return False
      Return siGlobs.NoWiz <> "1" AndAlso (siGlobs.MyRequest Is Nothing OrElse siGlobs.MyRequest.Cookies("NoWiz") Is Nothing OrElse siGlobs.MyRequest.Cookies("NoWiz").Value <> "1")
    End Function

  End Class

End Namespace
