Imports System.Text.RegularExpressions

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The helpers machine.aspx's folder, file and message transactions use.</summary>
  Partial Public Class SILUtility

    ''' <summary>
    ''' Splits "folderID+pathHash" (as FolderGetDetailsXml gives them: the ID's digits, one
    ''' separator, the hash). Without a separator the digits are the ID and the rest the hash.
    ''' </summary>
    Public Shared Sub SplitFolderIDAndPathHash(combined As String, ByRef folderID As String, ByRef pathHash As String)
      If combined Is Nothing Then combined = ""
      combined = combined.Trim()
      Dim i As Integer = 0
      While i < combined.Length AndAlso Char.IsDigit(combined(i))
        i += 1
      End While
      Dim rest As String = combined.Substring(i)
      If rest <> "" AndAlso Not Char.IsLetterOrDigit(rest(0)) Then rest = rest.Substring(1)
      folderID = combined.Substring(0, i)
      pathHash = rest
    End Sub

    Public Shared Function BitsAdd(value As Integer, bitNo As Integer) As Integer
      Return value Or (1 << bitNo)
    End Function

    Public Shared Function BitIsSet(value As Integer, bitNo As Integer) As Boolean
      Return (value And (1 << bitNo)) <> 0
    End Function

    ''' <summary>The non-empty, trimmed items of a delimited string.</summary>
    Public Shared Function DelimitedString2ArrayList(text As String, delimiter As String) As ArrayList
      Dim result As New ArrayList()
      If String.IsNullOrEmpty(text) Then Return result
      For Each item As String In Split(text, delimiter)
        If item.Trim() <> "" Then result.Add(item.Trim())
      Next
      Return result
    End Function

    Public Shared Function ListJoin(list As List(Of String), delimiter As String) As String
      If list Is Nothing Then Return ""
      Return String.Join(delimiter, list)
    End Function

    ''' <summary>One element per entry, named after its key, with the value escaped.</summary>
    Public Shared Function HashTable2XML(table As SILDictionary(Of String, String)) As String
      Dim sb As New Text.StringBuilder()
      If table Is Nothing Then Return ""
      For Each pair As KeyValuePair(Of String, String) In table
        MakeTag(sb, pair.Key, XHTMLClean(pair.Value, True))
      Next
      Return sb.ToString()
    End Function

    ''' <summary>File contents are carried as strings of bytes (one char per byte, ISO-8859-1).</summary>
    Public Shared ReadOnly ByteChars As Text.Encoding = Text.Encoding.GetEncoding(28591)

    Public Shared Function MakeBase64String(byteString As String) As String
      Return Convert.ToBase64String(ByteChars.GetBytes(If(byteString, "")))
    End Function

    ''' <summary>A file's text encoding from its MiscBitField: bit 1 marks UTF-8, else ISO-8859-1.</summary>
    Public Shared Function MiscBitFieldToCharset(miscBitField As Integer) As Text.Encoding
      If BitIsSet(miscBitField, 1) Then Return New Text.UTF8Encoding(False)
      Return ByteChars
    End Function

    Public Shared Function MakeStandardTimeDate(value As Date) As String
      Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Public Shared Function isValidEmail(address As String, allowEmpty As Boolean) As Boolean
      If String.IsNullOrEmpty(address) Then Return allowEmpty
      Return Regex.IsMatch(address, "^[^@\s,;<>""]+@[^@\s,;<>""]+\.[^@\s,;<>""]+$")
    End Function

  End Class

End Namespace
