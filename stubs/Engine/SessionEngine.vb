' STAND-IN for the product's session sub-engine (objEngine.sessionEngine), which is not part of
' this code: the user sessions (usersessions table).
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_sessionEngine As SessionEngine
    Public ReadOnly Property sessionEngine As SessionEngine
      Get
        If m_sessionEngine Is Nothing Then m_sessionEngine = New SessionEngine(Me, siGlobs)
        Return m_sessionEngine
      End Get
    End Property
  End Class

  Partial Public Class SessionEngine
    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    ''' <summary>Ends the session: its row goes, and the sign-off is audited with the engine's ErrorDescription as the reason.</summary>
    Public Sub SessionRemove(sessionID As String)
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT Username, InstID, IPAddress FROM usersessions WHERE SessionID=@p0", sessionID).Rows
        Parent.LogAuditLong(AuditLogActions.Security.SignOff, CStr(row("InstID")), CStr(row("Username")), "", "", "", "", "", "", CStr(row("IPAddress")), 0,
                            "", "", "", "", Parent.ErrorDescription, "", "", "", 0, "", "", "", "")
      Next
      siGlobs.objWrap.Execute("DELETE FROM usersessions WHERE SessionID=@p0", sessionID)
      siGlobs.objWrap.Execute("DELETE FROM samlsessions WHERE SessionID=@p0", sessionID)
    End Sub

  End Class

End Namespace
