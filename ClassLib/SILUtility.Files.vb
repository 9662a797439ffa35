Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUtility

    ''' <summary>The extension of a file name, without the dot ("" when there is none).</summary>
    Public Function GetFileExtension(fileName As String) As String
      If String.IsNullOrEmpty(fileName) Then Return ""
      Dim dot As Integer = fileName.LastIndexOf("."c)
      If dot < 0 OrElse dot < fileName.LastIndexOfAny({"/"c, "\"c}) Then Return ""
      Return fileName.Substring(dot + 1)
    End Function

  End Class

End Namespace
