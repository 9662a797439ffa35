Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILFolder

    ''' <summary>A web-post folder's reply: where to, after how many seconds ("0" = at once), how, and the texts.</summary>
    Public ResponsePath As String = ""
    Public ResponseTime As String = ""
    Public ResponseType As Integer = 0
    Public ResponseSubject As String = ""
    Public ResponseText As String = ""

    Private Sub ReadResponse(row As DataRow)
      ResponsePath = SILDBWrap.MakeNonNull(row("ResponsePath"), "")
      ResponseTime = SILDBWrap.MakeNonNull(row("ResponseTime"), "")
      ResponseType = CInt(row("ResponseType"))
      ResponseSubject = SILDBWrap.MakeNonNull(row("ResponseSubject"), "")
      ResponseText = SILDBWrap.MakeNonNull(row("ResponseText"), "")
    End Sub

  End Class

End Namespace
