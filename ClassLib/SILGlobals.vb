Imports System.Web.SessionState
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The per-request globals: the ASP.NET objects, the incoming variables and the service objects
  ''' (objDebug, objWrap, objUtility, objI11N, objUser, objEngine, objSession). Call InitGlobals
  ''' first, then InitVariables; CleanupVariables releases the database connection.
  ''' </summary>
  Partial Public Class SILGlobals

    ''' <summary>
    ''' InitGlobals sets these. They are Nothing before then, which RequestValue, InterfaceType,
    ''' GetOrgID and GetLangCode check for.
    ''' </summary>
    Public MyRequest As HttpRequest
    Public MyResponse As HttpResponse
    Public MyApplicationState As HttpApplicationState
    Public objSession As SILHttpSessionWrapper
    ''' <summary>
    ''' Made with each SILGlobals; SILDebug reads the DebugLevel setting once here, so a changed
    ''' setting applies only to later instances.
    ''' </summary>
    Public objDebug As New SILDebug()
    Public objUtility As New SILUtility()
    Public objI11N As New SILI11N()
    ''' <summary>
    ''' Left Nothing until InitVariables creates them.
    ''' </summary>
    Public objWrap As SILDBWrap
    Public objUser As SILUser
    Public objEngine As SILEngine

    Public AspName As String = ""
    Public Transaction As String = ""
    ''' <summary>
    ''' GetIncomingVariables fills these through ArgNames; the constructor starts each at "".
    ''' </summary>
    Public Arg01, Arg02, Arg03, Arg04, Arg05, Arg06, Arg07, Arg08, Arg09, Arg10, Arg11, Arg12, Arg13, Arg14 As String
    Public Opt01, Opt02, Opt03, Opt04, Opt05, Opt06, Opt07, Opt08, Opt09, Opt10, Opt11, Opt12, Opt13, Opt14, Opt15, Opt16, Opt17, Opt18, Opt19 As String
    Public LoginName As String = ""
    Public Password As String = ""
    Public FromSignon As String = ""
    Public FromCertToUser As String = ""
    ''' <summary>With FromCertToUser: "organisation/login name/certificate hash" of the user certtouser.aspx found.</summary>
    Public CertToUser As String = ""
    Public CsrfTokenIncoming As String = ""
    Public NoWiz As String = ""
    Public MinWizVersion As String = ""
    Public AgentBrand As String = ""
    Public AgentVersion As String = ""
    ''' <summary>
    ''' Stays "0" until GetOrgID sets it.
    ''' </summary>
    Public OrgID As String = "0"
    Public TheDSN As String = "MariaDB"

    ''' <summary>Cookie lifetime in days for the long-term cookies.</summary>
    Public LongTermCookieDuration As Integer = 365
    Public ShowSystemErrorMessages As String = SystemSettings.GetSetting("ShowSystemErrorMessages", "0")

    ''' <summary>
    ''' Every name must be a public String field of this class, because ArgumentValue reaches the
    ''' fields by name. The order is also MakeArgumentXML's tag order. Password is not listed.
    ''' </summary>
    Private Shared ReadOnly ArgNames As String() = {"Transaction", "Arg01", "Arg02", "Arg03", "Arg04", "Arg05", "Arg06", "Arg07", "Arg08", "Arg09", "Arg10", "Arg11", "Arg12", "Arg13", "Arg14",
      "Opt01", "Opt02", "Opt03", "Opt04", "Opt05", "Opt06", "Opt07", "Opt08", "Opt09", "Opt10", "Opt11", "Opt12", "Opt13", "Opt14", "Opt15", "Opt16", "Opt17", "Opt18", "Opt19", "LoginName", "FromSignon"}

    Public Sub New()
      ' Gives the utility object its link back to these globals, and sets every ArgNames field to
      ' "".
      objUtility.siGlobs = Me
      ClearArguments()
    End Sub

    Public Sub InitGlobals(request As HttpRequest, response As HttpResponse, session As Object, Optional application As HttpApplicationState = Nothing)
      MyRequest = request
      MyResponse = response
      MyApplicationState = application
      ' A wrapper that is handed in is reused as it is. Any other object is cast to
      ' HttpSessionState and wrapped.
      If TypeOf session Is SILHttpSessionWrapper Then
        objSession = CType(session, SILHttpSessionWrapper)
      Else
        objSession = New SILHttpSessionWrapper(Me, CType(session, HttpSessionState))
      End If
    End Sub

    ''' <summary>Creates the per-request objects; it is fine to call it more than once.</summary>
    Public Sub InitVariables(Optional useSession As Boolean = True)
      ' Each object is created only when missing, so repeated calls keep the same database
      ' wrapper, engine and user.
      If objWrap Is Nothing Then objWrap = New SILDBWrap(objDebug)
      If objEngine Is Nothing Then objEngine = New SILEngine(Me)
      If objUser Is Nothing Then objUser = New SILUser(Me)
      objDebug.Log(60, AspName & " InitVariables " & If(MyRequest Is Nothing, "", MyRequest.RawUrl))
    End Sub

    Public Sub CleanupVariables()
      ' Closes the connection. The wrapper stays, and its Connection property opens a new
      ' connection if the wrapper is used again.
      If objWrap IsNot Nothing Then objWrap.Dispose()
    End Sub

    ''' <summary>A variable from the query string or the posted form ("" when absent).</summary>
    Public Function RequestValue(name As String) As String
      If MyRequest Is Nothing Then Return ""
      ' A posted value wins over a query-string value of the same name.
      Dim value As String = MyRequest.Form(name)
      If value Is Nothing Then value = MyRequest.QueryString(name)
      Return If(value, "")
    End Function

    Private Property ArgumentValue(name As String) As String
      Get
        ' Late-bound access to the field with this name, so a name the class lacks fails only at
        ' run time.
        Return CStr(CallByName(Me, name, CallType.Get))
      End Get
      Set(value As String)
        CallByName(Me, name, CallType.Let, value)
      End Set
    End Property

    ''' <summary>Reads Transaction, ArgNN, OptNN, LoginName, Password, the CSRF token and the agent from the request.</summary>
    Public Sub GetIncomingVariables(Optional validateCT As Boolean = True)
      For Each name As String In ArgNames
        Dim value As String = RequestValue(name)
        ' Falls back to the lower-case name, e.g. arg01 for Arg01. A field sent under neither name
        ' is set to "", which wipes any earlier value.
        If value = "" Then value = RequestValue(name.ToLower())
        ArgumentValue(name) = value
      Next
      Password = RequestValue("Password")
      CsrfTokenIncoming = RequestValue("csrftoken")
      NoWiz = RequestValue("NoWiz")
      MinWizVersion = RequestValue("MinWizVersion")
      ' Sets AgentBrand and AgentVersion from the browser; GetIncomingMachineVariables may then
      ' replace them with the AgentBrand field.
      GetIncomingAgentInfo()
    End Sub

    Public Sub GetIncomingAgentInfo()
      If MyRequest Is Nothing OrElse MyRequest.Browser Is Nothing Then Return
      AgentBrand = If(MyRequest.Browser.Browser, "")
      AgentVersion = If(MyRequest.Browser.Version, "")
    End Sub

    Public Sub ClearArguments()
      For Each name As String In ArgNames
        ArgumentValue(name) = ""
      Next
    End Sub

    Public Function MakeArgumentXML() As String
      Dim xml As New Text.StringBuilder("<Arguments>")
      For Each name As String In ArgNames
        ' Password is not among ArgNames, so it never appears in this XML.
        xml.Append(SILUtility.MakeTag(name, ArgumentValue(name)))
      Next
      Return xml.Append("</Arguments>").ToString()
    End Function

    ''' <summary>
    ''' Pairs with LoadArgumentsFromSessionIfNeeded: it keeps the request's arguments across a
    ''' redirect under MyArgs_ keys, with MyArgs_Saved as the marker the load checks.
    ''' </summary>
    Public Sub SaveArgumentsToSessionForRedirect(Optional includePassword As Boolean = False)
      For Each name As String In ArgNames
        objSession.SetValue("MyArgs_" & name, ArgumentValue(name))
      Next
      If includePassword Then objSession.SetValue("MyArgs_Password", Password)
      ' The certificate link is recorded only when FromCertToUser is set and the request carries a
      ' certificate.
      Dim cert As SILClientCert = If(FromCertToUser = "", Nothing, SILUtility.MakeCertWrapperFromRequest(MyRequest))
      If cert IsNot Nothing AndAlso cert.IsPresent Then
        objSession.SetValue("MyArgs_FromCertToUser", FromCertToUser)
        objSession.SetValue("MyArgs_CertToUser", OrgID & "/" & LoginName & "/" & cert.GetX509Certificate2().GetCertHashString())
      End If
      objSession.SetValue("MyArgs_Saved", "1")
    End Sub

    Public Sub LoadArgumentsFromSessionIfNeeded()
      ' Without the marker nothing is read, so arguments are restored at most once per save.
      If objSession.GetValue("MyArgs_Saved") <> "1" Then Return
      ' These two come from the session even when empty, replacing what the request set.
      FromCertToUser = objSession.GetValue("MyArgs_FromCertToUser")
      CertToUser = objSession.GetValue("MyArgs_CertToUser")
      objSession.RemoveValue("MyArgs_FromCertToUser")
      objSession.RemoveValue("MyArgs_CertToUser")
      For Each name As String In ArgNames
        ' Request values win: a saved value only fills a field the request left empty, and each
        ' saved key is then removed.
        If ArgumentValue(name) = "" Then ArgumentValue(name) = objSession.GetValue("MyArgs_" & name)
        objSession.RemoveValue("MyArgs_" & name)
      Next
      If Password = "" Then Password = objSession.GetValue("MyArgs_Password")
      objSession.RemoveValue("MyArgs_Password")
      objSession.RemoveValue("MyArgs_Saved")
    End Sub

    Public Function MakeQueryDict(maxItems As Integer) As SILDictionary(Of String, String)
      Dim result As New SILDictionary(Of String, String)
      For Each key As String In MyRequest.QueryString.AllKeys
        ' Keys are taken in query-string order until maxItems are stored. A value without a name
        ' has a Nothing key and is skipped, and keys differing only in case share one entry.
        If key IsNot Nothing AndAlso result.Count < maxItems Then result(key) = MyRequest.QueryString(key)
      Next
      Return result
    End Function

    ''' <summary>
    ''' Sets OrgID: from the given ID or organisation name; when none is given, from the request's
    ''' OrgID, the session, the long-term cookie, the host name, and last the default organisation.
    ''' </summary>
    Public Function GetOrgID(Optional orgHint As String = "") As String
      Dim found As String = ""
      If objWrap Is Nothing Then InitVariables(True)
      ' A hint decides alone: a numeric hint is looked up by ID and other text by name. A miss
      ' goes straight to the default organisation.
      If orgHint <> "" Then
        If IsID(orgHint) Then
          found = CStr(objWrap.Scalar("SELECT ID FROM institutions WHERE ID=@p0", CInt(orgHint)))
        Else
          found = CStr(objWrap.Scalar("SELECT ID FROM institutions WHERE Name=@p0", orgHint))
        End If
      Else
        Dim candidates As New List(Of String)
        candidates.Add(RequestValue("OrgID"))
        If objSession IsNot Nothing Then candidates.Add(objSession.GetValue("MyInstID"))
        If MyRequest IsNot Nothing AndAlso MyRequest.Cookies("siLockLongTermInstID") IsNot Nothing Then candidates.Add(MyRequest.Cookies("siLockLongTermInstID").Value)
        ' The candidates are tried in order: request, session, cookie. The first one that is the
        ' ID of an existing institution wins.
        For Each candidate As String In candidates
          If found = "" AndAlso IsID(candidate) Then found = CStr(objWrap.Scalar("SELECT ID FROM institutions WHERE ID=@p0", CInt(candidate)))
        Next
        ' Rows with an empty Hostname are excluded, so only an organisation with a host name set
        ' can match the request's host.
        If found = "" AndAlso MyRequest IsNot Nothing Then found = CStr(objWrap.Scalar("SELECT ID FROM institutions WHERE Hostname<>'' AND Hostname=@p0", MyRequest.Url.Host))
      End If
      If found = "" Then found = CStr(objWrap.Scalar("SELECT ID FROM institutions WHERE DefaultInst=1"))
      ' Scalar gives Nothing when no row matches, and Nothing compares equal to "" above. If even
      ' the default lookup fails, OrgID becomes "0".
      OrgID = If(found, "0")
      Return OrgID
    End Function

    ''' <summary>A number that fits an ID; any other text is no ID.</summary>
    Private Shared Function IsID(text As String) As Boolean
      ' Bounds the number so that the CInt calls in GetOrgID do not overflow: "3000000000" is
      ' numeric but is not an ID.
      Return IsNumeric(text) AndAlso Math.Abs(CDbl(text)) <= Integer.MaxValue
    End Function

    ''' <summary>The language asked for by the request or its cookie; "" means the default.</summary>
    Public Function GetLangCode() As String
      Dim lang As String = RequestValue("Language")
      If lang = "" AndAlso MyRequest IsNot Nothing AndAlso MyRequest.Cookies("DALTAREXLang") IsNot Nothing Then lang = MyRequest.Cookies("DALTAREXLang").Value
      ' The raw value goes through CustomClean with letters, hyphen and underscore as its
      ' character set.
      Return SILUtility.CustomClean("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ-_", lang)
    End Function

    Public Sub ReadRegistryHuman()
      ShowSystemErrorMessages = SystemSettings.GetSetting("ShowSystemErrorMessages", "0")
    End Sub

    Public Sub SetHTTPToNoCaching()
      MyResponse.Cache.SetCacheability(HttpCacheability.NoCache)
      MyResponse.Cache.SetNoStore()
      MyResponse.AddHeader("Pragma", "no-cache")
      MyResponse.Expires = -1
    End Sub

    Public Sub SetHTTPSecurityHeaders()
      ' AddHeader appends, so calling this twice on one response sends each header twice.
      MyResponse.AddHeader("X-Frame-Options", "SAMEORIGIN")
      MyResponse.AddHeader("X-Content-Type-Options", "nosniff")
      MyResponse.AddHeader("X-XSS-Protection", "1; mode=block")
    End Sub

  End Class

End Namespace
