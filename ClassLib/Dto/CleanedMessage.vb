Imports Ganss.Xss

Namespace ValvoVex.DMZ.ClassLib.Dto

  ''' <summary>
  ''' A message body with whatever could run script in a browser taken out (HtmlSanitizer does
  ''' the cleaning). IsChanged tells that the cleaning had to take something out, and only then
  ''' Value differs from the body; IsSafe tells that the cleaning succeeded.
  ''' </summary>
  Public Class CleanedMessage

    Public ReadOnly Value As String = ""
    Public ReadOnly IsChanged As Boolean
    Public ReadOnly IsSafe As Boolean

    ''' <param name="keepFormatting">False also strips the formatting tags the sanitizer allows.</param>
    Public Sub New(body As String, keepFormatting As Boolean)
      Try
        Value = Clean(body, keepFormatting, IsChanged)
        IsSafe = True
      Catch ex As Exception
        IsSafe = False
      End Try
    End Sub

    Public Shared Function GetCleanedValue(body As String, keepFormatting As Boolean) As String
      Return Clean(body, keepFormatting, False)
    End Function

    Private Shared Function Clean(body As String, keepFormatting As Boolean, ByRef changed As Boolean) As String
      changed = False
      If String.IsNullOrEmpty(body) Then Return ""
      Dim removed As Boolean = False
      Dim sanitizer As New HtmlSanitizer()
      AddHandler sanitizer.RemovingTag, Sub(s, e) removed = True
      AddHandler sanitizer.RemovingAttribute, Sub(s, e) removed = True
      AddHandler sanitizer.RemovingStyle, Sub(s, e) removed = True
      AddHandler sanitizer.RemovingAtRule, Sub(s, e) removed = True
      AddHandler sanitizer.RemovingCssClass, Sub(s, e) removed = True
      Dim cleaned As String = sanitizer.Sanitize(body)
      If Not removed Then cleaned = body
      If Not keepFormatting Then cleaned = SILUtility.StripTags(cleaned, "")
      changed = cleaned <> body
      Return cleaned
    End Function

  End Class

End Namespace
