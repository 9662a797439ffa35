Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SNIUtil

    ''' <summary>The CPU time (user and system) this process has used, in seconds.</summary>
    Public Function GetProcessCPUSecs() As Double
      Using process As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
        Return process.TotalProcessorTime.TotalSeconds
      End Using
    End Function

  End Class

End Namespace
