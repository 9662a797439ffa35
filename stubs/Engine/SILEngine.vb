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

  ''' <summary>What the sub-engines share: their engine, which keeps the error, and the request's globals.</summary>
  Public MustInherit Class SubEngine

    Protected ReadOnly Parent As SILEngine
    Protected ReadOnly siGlobs As SILGlobals

    Protected Sub New(parentEngine As SILEngine, globals As SILGlobals)
      Parent = parentEngine
      siGlobs = globals
    End Sub

    Protected ReadOnly Property Wrap As SILDBWrap
      Get
        Return siGlobs.objWrap
      End Get
    End Property

    Protected Function Fail(code As Integer, description As String) As Boolean
      Parent.ErrorCode = code
      Parent.ErrorDescription = description
      Return False
    End Function

  End Class

End Namespace
