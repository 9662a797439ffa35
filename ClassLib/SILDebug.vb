Imports System.IO
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>Debug verbosity levels; a message is written when its level is at or below the set level.</summary>
  Public Enum DebugLevels
    dlErrors = 10
    dlWarning = 20
    dlComments = 30
    dlMoreInfo = 40
    dlEveryCall = 50
    DebugL05VerboseFlowTrace = 50
    DebugL06VerboseVariableDump = 60
  End Enum

  ''' <summary>
  ''' The debug log (objDebug): lines written to logs/debug.log under the data folder when their
  ''' level is at or below the DebugLevel setting (default 60, everything).
  ''' </summary>
  Public Class SILDebug

    Public Enum DebugLevel
      Low = 20
      Medium = 40
      Detail = 60
      RecordSAMLMessages = 60
    End Enum

    Private Shared ReadOnly m_lock As New Object()
    Private ReadOnly m_level As Integer

    Public Sub New()
      m_level = CInt(SystemSettings.GetSetting("DebugLevel", "60"))
    End Sub

    Public Shared ReadOnly Property LogFile As String
      Get
        Return Path.Combine(SystemSettings.FilesBaseDir, "logs", "debug.log")
      End Get
    End Property

    Public Function GetDebug() As Integer
      Return m_level
    End Function

    Public Sub Log(level As Integer, message As String)
      If level > m_level Then Return
      Try
        SyncLock m_lock
          Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
          File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & level & "] " & message & Environment.NewLine)
        End SyncLock
      Catch ex As IOException
      End Try
    End Sub

    Public Sub LogLarge(level As Integer, message As String)
      Log(level, message)
    End Sub

    Public Sub LogException(level As Integer, message As String, ex As Exception)
      Log(level, message & ": " & If(ex Is Nothing, "(no exception)", ex.ToString()))
    End Sub

    Public Sub LogException(message As String, ex As Exception)
      LogException(DebugLevels.dlErrors, message, ex)
    End Sub

  End Class

End Namespace
