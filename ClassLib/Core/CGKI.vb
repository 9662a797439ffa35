Namespace ValvoVex.DMZ.Core.Cryptography

  ''' <summary>Key strings made from numeric parts.</summary>
  Public Class CGKI

    ''' <summary>The five parts as one key string, 16 hex digits each.</summary>
    Public Shared Function GKIS(part1 As Long, part2 As Long, part3 As Long, part4 As Long, part5 As Long) As String
      Dim sb As New Text.StringBuilder()
      For Each part As Long In {part1, part2, part3, part4, part5}
        sb.Append(part.ToString("x16"))
      Next
      Return sb.ToString()
    End Function

  End Class

End Namespace
