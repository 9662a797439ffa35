Imports System.Web.SessionState

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The session store (objSession): string values kept in the ASP.NET session.</summary>
  Public Class SILHttpSessionWrapper

    Private ReadOnly m_globals As SILGlobals
    Private ReadOnly m_session As HttpSessionState

    Public Sub New(globals As SILGlobals, session As HttpSessionState)
      m_globals = globals
      m_session = session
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
    ''' Asks for a new session ID after sign-on. The in-process session keeps its ID here, so this
    ''' answers False: the old ID was kept.
    ''' </summary>
    Public Function ReIssueNewSessionID() As Boolean
      Return False
    End Function

  End Class

End Namespace
