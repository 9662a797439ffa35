Namespace ValvoVex.DMZ.Application.Contracts.Users

  ''' <summary>The user's data that the pages read through the user object (objUser is one).</summary>
  Public Class UserDto
    Public Property Username As String = ""
    Public Property Permission As Integer = 0
    Public Property UserListLength As Integer = 0
  End Class

End Namespace
