Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The current user (objUser) of a request, anonymous until a sign-on or ActAs.</summary>
  Partial Public Class SILUser
    Inherits Global.ValvoVex.DMZ.Application.Contracts.Users.UserDto

    Protected siGlobs As SILGlobals

    Public InstID As Integer = 0
    Public ErrorCode As Integer = 0
    Public ErrorDescription As String = ""

    Public Sub New(globals As SILGlobals)
      siGlobs = globals
    End Sub

  End Class

End Namespace
