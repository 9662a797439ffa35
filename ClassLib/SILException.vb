Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>A page's error with the program's error code and its text.</summary>
  Public Class SILException
    Inherits Exception

    Public ReadOnly ErrorCode As Integer
    Public ReadOnly ErrorDescription As String

    Public Sub New(code As Integer, description As String)
      MyBase.New(description)
      ErrorCode = code
      ErrorDescription = description
    End Sub

  End Class

End Namespace
