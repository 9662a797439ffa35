Imports ValvoVex.DMZ.ClassLib

''' <summary>The common sign-on page (human.aspx, humancc.aspx).</summary>
Public Class SILHuman

End Class
