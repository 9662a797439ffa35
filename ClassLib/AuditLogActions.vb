Namespace ValvoVex.DMZ.Core

  ''' <summary>The actions the audit log (table log) records, and the text kept in log.Action.</summary>
  Public Class AuditLogActions

    Public Enum Security
      SignOn = 1
      SignOff = 2
      GuestAccess = 3
      FileSecFailCurrentUser = 4
      FileSecFailFTPClientCert = 5
      FileSecFailSSHClientCert = 6
      FTP_Connection_Not_Established = 7
    End Enum

    Public Enum File
      Upload = 1001
      Download = 1002
      RemovedByRecipient = 1003
    End Enum

    ''' <summary>"Security.SignOn", "File.Upload"...; a number with no name is written as it is.</summary>
    Public Shared Function GetActionString(action As [Enum]) As String
      Return action.GetType().Name & "." & action.ToString()
    End Function

  End Class

End Namespace
