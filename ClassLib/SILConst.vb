Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The program's constants; the pages import it by name.</summary>
  Public NotInheritable Class SILConst
  End Class

End Namespace
