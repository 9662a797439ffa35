Namespace ValvoVex.DMZ.Core

  ''' <summary>List helpers.</summary>
  Public NotInheritable Class ListUtility

    ''' <summary>True when the value equals one of the items.</summary>
    Public Shared Function InList(Of T)(value As T, ParamArray items As T()) As Boolean
      Return Array.IndexOf(items, value) >= 0
    End Function

  End Class

End Namespace
