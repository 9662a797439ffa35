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
        If m_moved IsNot Nothing Then Return m_movedID
        Return If(m_session Is Nothing, "", m_session.SessionID)
      End Get
    End Property

    Public Function GetValue(key As String) As String
      If m_moved IsNot Nothing Then Return If(m_moved.ContainsKey(key), CStr(m_moved(key)), "")
      If m_session Is Nothing OrElse m_session(key) Is Nothing Then Return ""
      Return CStr(m_session(key))
    End Function

    Public Sub SetValue(key As String, value As String)
      If m_moved IsNot Nothing Then m_moved(key) = value : Return
      If m_session IsNot Nothing Then m_session(key) = value
    End Sub

    Public Sub RemoveValue(key As String)
      If m_moved IsNot Nothing Then m_moved.Remove(key)
      If m_session IsNot Nothing Then m_session.Remove(key)
    End Sub

    Public Sub Clear()
      If m_moved IsNot Nothing Then m_moved.Clear()
      If m_session IsNot Nothing Then m_session.Clear()
    End Sub

    Public Sub Abandon()
      If m_session IsNot Nothing Then m_session.Abandon()
    End Sub

    ''' <summary>
    ''' Gives the browser a new session ID after sign-on, against session fixation: the session
    ''' cookie is dropped, so that the next request starts a session under a new ID, and a one-time
    ''' cookie lets that request take this session's values and user session rows over. They leave
    ''' the old ID at once: the rest of this request keeps them here, its rows under a moving ID.
    ''' False when there is no cookie-based session to move.
    ''' </summary>
    Public Function ReIssueNewSessionID() As Boolean
      Dim context As HttpContext = HttpContext.Current
      If m_session Is Nothing OrElse context Is Nothing OrElse m_session.IsCookieless Then Return False
      Dim token As String = Guid.NewGuid().ToString("N")
      m_moved = New Dictionary(Of String, Object)
      For Each key As String In m_session.Keys
        m_moved(key) = m_session(key)
      Next
      m_session.Clear()
      m_movedID = "moving-" & token
      MoveRows(m_session.SessionID, m_movedID)
      SyncLock m_moving
        m_moving(token) = Me
      End SyncLock
      context.Response.Cookies.Set(New HttpCookie(SessionCookieName, "") With {.Path = "/", .Expires = New DateTime(2000, 1, 1)})
      context.Response.Cookies.Set(New HttpCookie(MoveCookieName, token) With {.Path = "/", .HttpOnly = True})
      Return True
    End Function

    Private Const SessionCookieName As String = "ASP.NET_SessionId"
    Private Const MoveCookieName As String = "SessionMove"

    ''' <summary>Sessions whose values move to the next session of the browser holding the token.</summary>
    Private Shared ReadOnly m_moving As New Dictionary(Of String, SILHttpSessionWrapper)
    ''' <summary>After ReIssueNewSessionID: the session's values, and the ID its rows wait under.</summary>
    Private m_moved As Dictionary(Of String, Object)
    Private m_movedID As String

    Private Sub TakeOverMovedSession()
      Dim context As HttpContext = HttpContext.Current
      If context Is Nothing OrElse context.Request.Cookies(MoveCookieName) Is Nothing Then Return
      Dim token As String = context.Request.Cookies(MoveCookieName).Value
      Dim old As SILHttpSessionWrapper = Nothing
      SyncLock m_moving
        If Not m_moving.TryGetValue(token, old) OrElse old.m_session.SessionID = m_session.SessionID Then Return
        m_moving.Remove(token)
      End SyncLock
      For Each entry As KeyValuePair(Of String, Object) In old.m_moved
        m_session(entry.Key) = entry.Value
      Next
      context.Response.Cookies.Set(New HttpCookie(MoveCookieName, "") With {.Path = "/", .Expires = New DateTime(2000, 1, 1)})
      MoveRows(old.m_movedID, m_session.SessionID)
    End Sub

    Private Sub MoveRows(fromID As String, toID As String)
      If m_globals.objWrap Is Nothing Then m_globals.objWrap = New SILDBWrap(m_globals.objDebug)
      m_globals.objWrap.Execute("UPDATE usersessions SET SessionID=@p0 WHERE SessionID=@p1", toID, fromID)
      m_globals.objWrap.Execute("UPDATE samlsessions SET SessionID=@p0 WHERE SessionID=@p1", toID, fromID)
    End Sub

  End Class

End Namespace
