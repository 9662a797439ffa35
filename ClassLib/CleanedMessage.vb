Imports System.Text.RegularExpressions

Namespace ValvoVex.DMZ.ClassLib.Dto

  ''' <summary>
  ''' A message body with the markup that could run script taken out: script, style, iframe,
  ''' object, embed, form and similar elements, on... event attributes and javascript:/vbscript:
  ''' links. A body that still holds such markup after repeated cleaning (markup hidden inside
  ''' markup) is not safe and must not be stored.
  ''' </summary>
  Public Class CleanedMessage

    Private Shared ReadOnly Harmful As Regex() = {
      New Regex("<(script|style|iframe|frame|frameset|object|embed|applet|form|meta|link|base)\b[^>]*>[\s\S]*?</\1\s*>", RegexOptions.IgnoreCase),
      New Regex("</?(script|style|iframe|frame|frameset|object|embed|applet|form|meta|link|base)\b[^>]*>", RegexOptions.IgnoreCase),
      New Regex("\s+on[a-z]+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", RegexOptions.IgnoreCase),
      New Regex("(java|vb)script\s*:", RegexOptions.IgnoreCase)}

    Public ReadOnly Property Value As String
    Public ReadOnly Property IsSafe As Boolean
    Public ReadOnly Property IsChanged As Boolean

    ''' <param name="allowMarkup">False: all markup is escaped instead of cleaned.</param>
    Public Sub New(body As String, allowMarkup As Boolean)
      Dim text As String = If(body, "")
      If Not allowMarkup Then
        Value = SILUtility.XHTMLClean(text, False)
        IsSafe = True
      Else
        Dim cleaned As String = text
        For pass As Integer = 1 To 5
          Dim before As String = cleaned
          For Each rule As Regex In Harmful
            cleaned = rule.Replace(cleaned, "")
          Next
          If cleaned = before Then
            IsSafe = True
            Exit For
          End If
        Next
        Value = cleaned
      End If
      IsChanged = Value <> text
    End Sub

    Public Shared Function GetCleanedValue(body As String, allowMarkup As Boolean) As String
      Return New CleanedMessage(body, allowMarkup).Value
    End Function

  End Class

End Namespace
