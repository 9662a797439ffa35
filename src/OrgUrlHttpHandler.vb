' Base for session-aware HTTP handlers whose URL may carry an organization number as the first
' path segment after the application root. ProcessRequest builds fresh globals and a session
' wrapper and extracts that number. The Globals, HttpSession and UrlOrgID properties are only
' filled once the base ProcessRequest has run.
Imports System.Web
Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core.Session

Public MustInherit Class OrgUrlHttpHandler
    Implements IHttpHandler
    Implements IRequiresSessionState

    Private m_globals As SILGlobals
    Private m_httpsession As SILHttpSessionWrapper
    ''' <summary>
    ''' An empty string means no org ID was found in the path.
    ''' </summary>
    Private m_urlorgid As String = String.Empty 'do not default to nothing

    Public MustOverride ReadOnly Property IsReusable() As Boolean _
Implements System.Web.IHttpHandler.IsReusable

    Public Overridable Sub ProcessRequest(context As HttpContext) _
      Implements IHttpHandler.ProcessRequest
        m_globals = New SILGlobals
        ' Reset on each request so a reused handler instance never keeps an org ID from an earlier
        ' request.
        m_urlorgid = String.Empty
        m_httpsession = New SILHttpSessionWrapper(m_globals, context.Session)
        m_globals.InitGlobals(context.Request, context.Response, m_httpsession, context.Application)
        'Handle compatibility
        Dim appPath As String =
          context.Request.ApplicationPath
        Dim fullRequestPath As String = context.Request.Path
        '
        ' Suppose the fullRequestPath is r$4Lg/code/web/smilbrowser/smils/emsmilfolder.smil
        '			  appPath is /web
        ' Then we want relativeRequestPath:		  $4Lg/code/web/smilbrowser/smils/emsmilfolder.smil
        '
        Dim relativeRequestPath As String = fullRequestPath.Remove(0, appPath.Length).TrimStart("/"c)
        m_globals.objDebug.Log(SILDebug.DebugLevel.Detail,
                               String.Format("OrgUrlHttpHandler: Calculated relative request path '{0}' from full request path '{1}'",
                                  relativeRequestPath, fullRequestPath))
        ' A path with no further slash, such as /web/42, yields no org ID.
        If relativeRequestPath.Contains("/") Then
            Dim possibleUrlOrgId As String =
                relativeRequestPath.Substring(0, relativeRequestPath.IndexOf("/"c))
            ' The segment must pass IsNumeric and also parse as a Long from 0 to 9999; the
            ' original text is stored, so 0042 stays 0042.
            If IsNumeric(possibleUrlOrgId) Then
                Dim urlOrgId As Long = 0
                If Long.TryParse(possibleUrlOrgId, urlOrgId) AndAlso
                    urlOrgId >= 0 AndAlso urlOrgId < 10000 Then
                    m_globals.objDebug.Log(SILDebug.DebugLevel.Detail,
                                           String.Format("OrgUrlHttpHandler: Found org ID {0} in request path", possibleUrlOrgId))
                    m_urlorgid = possibleUrlOrgId
                End If
            End If
        End If
    End Sub

    Protected ReadOnly Property Globals As SILGlobals
        Get
            Return m_globals
        End Get
    End Property

    Protected ReadOnly Property HttpSession As SILHttpSessionWrapper
        Get
            Return m_httpsession
        End Get
    End Property

    Protected ReadOnly Property UrlOrgID As String
        Get
            Return m_urlorgid
        End Get
    End Property

End Class
