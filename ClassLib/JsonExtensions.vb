Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Namespace ValvoVex.DMZ.Core

  ''' <summary>Add on a JToken that is a container (an array or object), as SILAjax builds its lists.</summary>
  Public Module JsonExtensions

    <Extension>
    Public Sub Add(token As JToken, content As Object)
      CType(token, JContainer).Add(content)
    End Sub

  End Module

End Namespace
