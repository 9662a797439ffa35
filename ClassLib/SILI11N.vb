Imports System.IO
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The message catalogue (objI11N): numbered texts read from App_Data/messages.txt under the web
  ''' root, one "number=text" a line, with {0}, {1}... for the arguments.
  ''' </summary>
  Public Class SILI11N

    ''' <summary>
    ''' Shared by every instance and filled once, on the first call to Messages; nothing here resets
    ''' it, so edits to the file take effect only when the process restarts.
    ''' </summary>
    Private Shared m_messages As Dictionary(Of Integer, String)
    Private m_lang As String = ""

    Private Shared Function Messages() As Dictionary(Of Integer, String)
      If m_messages Is Nothing Then
        Dim loaded As New Dictionary(Of Integer, String)
        Dim file As String = Path.Combine(SystemSettings.WebRoot, "App_Data", "messages.txt")
        If IO.File.Exists(file) Then
          For Each line As String In IO.File.ReadAllLines(file, Text.Encoding.UTF8)
            Dim eq As Integer = line.IndexOf("="c)
            Dim number As Integer
            ' Lines with no "=", with "=" first, or with a non-numeric key are skipped, and a
            ' later line with the same number overwrites an earlier one. Everything after the
            ' first "=" is kept untrimmed: "12 = Hi {0}" gives 12 → " Hi {0}".
            If eq > 0 AndAlso Integer.TryParse(line.Substring(0, eq).Trim(), number) Then loaded(number) = line.Substring(eq + 1)
          Next
        End If
        m_messages = loaded
      End If
      Return m_messages
    End Function

    Public Function GetMsg(number As Integer, ParamArray args As Object()) As String
      Dim text As String = Nothing
      ' An unknown number, or a missing file, gives "Message 12" for number 12 rather than an
      ' error.
      If Not Messages().TryGetValue(number, text) Then Return "Message " & number
      ' Without arguments the text is returned as it stands, so literal braces need no escaping.
      If args Is Nothing OrElse args.Length = 0 Then Return text
      Return String.Format(text, args)
    End Function

    ''' <summary>
    ''' The language is only stored; GetMsg does not use it.
    ''' </summary>
    Public Sub SetLang(code As String)
      m_lang = If(code, "")
    End Sub

    Public Function GetLang() As String
      Return m_lang
    End Function

  End Class

End Namespace
