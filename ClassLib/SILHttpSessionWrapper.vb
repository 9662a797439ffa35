Imports System.Web.SessionState

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The session store (objSession): string values kept in the ASP.NET session.</summary>
  Public Class SILHttpSessionWrapper

    Private ReadOnly m_globals As SILGlobals
    Private ReadOnly m_session As HttpSessionState

    Public Sub New(globals As SILGlobals, session As HttpSessionState)
      m_globals = globals
      m_session = session
      If session IsNot Nothing Then TakeOverMovedSession()
    End Sub

    Public ReadOnly Property Session As HttpSessionState
      Get
        Return m_session
      End Get
    End Property

    Public ReadOnly Property SessionId As String
      Get
        Return If(m_session Is Nothing, "", m_session.SessionID)
      End Get
    End Property

    Public Function GetValue(key As String) As String
      If m_session Is Nothing OrElse m_session(key) Is Nothing Then Return ""
      Return CStr(m_session(key))
    End Function

    Public Sub SetValue(key As String, value As String)
      If m_session IsNot Nothing Then m_session(key) = value
    End Sub

    Public Sub RemoveValue(key As String)
      If m_session IsNot Nothing Then m_session.Remove(key)
    End Sub

    Public Sub Clear()
      If m_session IsNot Nothing Then m_session.Clear()
    End Sub

    Public Sub Abandon()
      If m_session IsNot Nothing Then m_session.Abandon()
    End Sub

    ''' <summary>
    ''' Gives the browser a new session ID after sign-on, against session fixation: the session
    ''' cookie is dropped, so that the next request starts a session under a new ID, and a one-time
    ''' cookie lets that request take this session's values and user session rows over (the old ID
    ''' keeps none). False when there is no cookie-based session to move.
    ''' </summary>
    Public Function ReIssueNewSessionID() As Boolean
      Dim context As HttpContext = HttpContext.Current
      If m_session Is Nothing OrElse context Is Nothing OrElse m_session.IsCookieless Then Return False
      Dim token As String = Guid.NewGuid().ToString("N")
      SyncLock m_moving
        m_moving(token) = m_session
      End SyncLock
      context.Response.Cookies.Set(New HttpCookie(SessionCookieName, "") With {.Path = "/", .Expires = New DateTime(2000, 1, 1)})
      context.Response.Cookies.Set(New HttpCookie(MoveCookieName, token) With {.Path = "/", .HttpOnly = True})
      Return True
    End Function

    Private Const SessionCookieName As String = "ASP.NET_SessionId"
    Private Const MoveCookieName As String = "SessionMove"

    ''' <summary>Sessions whose values move to the next session of the browser holding the token.</summary>
    Private Shared ReadOnly m_moving As New Dictionary(Of String, HttpSessionState)

    Private Sub TakeOverMovedSession()
      Dim context As HttpContext = HttpContext.Current
      If context Is Nothing OrElse context.Request.Cookies(MoveCookieName) Is Nothing Then Return
      Dim token As String = context.Request.Cookies(MoveCookieName).Value
      Dim oldSession As HttpSessionState = Nothing
      SyncLock m_moving
        If Not m_moving.TryGetValue(token, oldSession) OrElse oldSession.SessionID = m_session.SessionID Then Return
        m_moving.Remove(token)
      End SyncLock
      For Each key As String In oldSession.Keys
        m_session(key) = oldSession(key)
      Next
      oldSession.Clear()
      context.Response.Cookies.Set(New HttpCookie(MoveCookieName, "") With {.Path = "/", .Expires = New DateTime(2000, 1, 1)})
      If m_globals.objWrap Is Nothing Then m_globals.objWrap = New SILDBWrap(m_globals.objDebug)
      m_globals.objWrap.Execute("UPDATE usersessions SET SessionID=@p0 WHERE SessionID=@p1", m_session.SessionID, oldSession.SessionID)
      m_globals.objWrap.Execute("UPDATE samlsessions SET SessionID=@p0 WHERE SessionID=@p1", m_session.SessionID, oldSession.SessionID)
    End Sub

  End Class

End Namespace
