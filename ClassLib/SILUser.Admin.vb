Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUser

    ''' <summary>An organisation administrator (30) or a system administrator (40).</summary>
    Public Function IsOrgAdminOrHigher() As Boolean
      Return Permission >= 30
    End Function

  End Class

End Namespace
