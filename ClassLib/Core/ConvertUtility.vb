Namespace ValvoVex.DMZ.Core

  ''' <summary>Conversions the pages call without naming a class.</summary>
  Public Module ConvertUtility

    Public Function StrToBool(value As String) As Boolean
      Return ValvoVex.DMZ.ClassLib.SILUtility.StrToBool(value)
    End Function

    Public Function IntToBool(value As Integer) As Boolean
      Return value <> 0
    End Function

  End Module

End Namespace
