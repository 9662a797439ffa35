' STAND-IN for the product's back-end engine (SILEngine and its sub-engines), which is not part
' of this code. It does the plain work of each called member on the same MariaDB tables that the
' pages' own SQL uses, through objWrap, with files kept under the data folder.
Imports ValvoVex.DMZ.ClassLib

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    Protected siGlobs As SILGlobals

    Public ErrorCode As Integer = 0
    Public ErrorDescription As String = ""

    Public Sub New(globals As SILGlobals)
      siGlobs = globals
    End Sub

    Public Sub ClearError()
      ErrorCode = 0
      ErrorDescription = ""
    End Sub

    Public Sub SetError(code As Integer, description As String)
      ErrorCode = code
      ErrorDescription = description
    End Sub

  End Class

End Namespace
