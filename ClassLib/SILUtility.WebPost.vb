Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Xsl

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The helpers the web-post and AS2 pages call: result codes, host rules, texts and files.</summary>
  Partial Public Class SILUtility

    ''' <summary>The worse (lower) of two result codes 40/30/20/10.</summary>
    Public Function WorseOf(code1 As Integer, code2 As Integer) As Integer
      Return Math.Min(code1, code2)
    End Function

    ''' <summary>True when the result code is worse (lower) than the reference code.</summary>
    Public Function IsWorseThan(code As Object, reference As Integer) As Boolean
      Return CInt(code) < reference
    End Function

    ''' <summary>True when item is one of the sep-separated entries of list (case and spaces ignored).</summary>
    Public Function ItemIsInString(list As String, sep As Char, item As String) As Boolean
      If list Is Nothing OrElse item Is Nothing Then Return False
      For Each entry As String In list.Split(sep)
        If String.Equals(entry.Trim(), item.Trim(), StringComparison.OrdinalIgnoreCase) Then Return True
      Next
      Return False
    End Function

    ''' <summary>Transforms the XML text with a stylesheet given as text.</summary>
    Public Function XMerge2(xml As String, xslText As String) As String
      Dim transform As New XslCompiledTransform()
      Using reader As XmlReader = XmlReader.Create(New StringReader(xslText))
        transform.Load(reader)
      End Using
      Dim doc As New XmlDocument()
      doc.LoadXml(xml)
      Using writer As New StringWriter()
        transform.Transform(doc, Nothing, writer)
        Return writer.ToString().Replace(ChrW(160), "&nbsp;") ' as HTML output writes it
      End Using
    End Function

    ''' <summary>Drops a leading &lt;?xml ...?&gt; declaration.</summary>
    Public Function StripXMLHead(text As String) As String
      If text Is Nothing Then Return ""
      Return Regex.Replace(text, "^\s*<\?xml[^>]*\?>\s*", "")
    End Function

    ''' <summary>Expands the paragraph and line-break tokens (###P###, ###BR###) into markup.</summary>
    Public Function ExpandKruftTags(text As String, Optional xhtml As Boolean = True) As String
      If text Is Nothing Then Return ""
      Return text.Replace("###P###", If(xhtml, "<p/>", "<p>")).Replace("###BR###", If(xhtml, "<br/>", "<br>"))
    End Function

    ''' <summary>
    ''' HTML to plain text for mail: line breaks and paragraphs become new lines, other tags are
    ''' dropped and entities are turned back into characters.
    ''' </summary>
    Public Function NonWebFormat(html As String, Optional unescape As Boolean = True) As String
      If html Is Nothing Then Return ""
      Dim text As String = Regex.Replace(html, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
      text = Regex.Replace(text, "</?p\s*/?>", vbCrLf & vbCrLf, RegexOptions.IgnoreCase)
      text = Regex.Replace(text, "<[^>]*>", "")
      If unescape Then text = HttpUtility.HtmlDecode(text)
      Return text
    End Function

    ''' <summary>
    ''' A setting may hold one text per language as "code::text" parts joined by "||"; this picks
    ''' the part of the given language (by default the current one), else the first (the default
    ''' language's). A text with no parts is returned whole.
    ''' </summary>
    Public Function GetSubstrForLang(text As String, Optional lang As String = "") As String
      If lang = "" AndAlso siGlobs IsNot Nothing Then lang = siGlobs.objI11N.GetLang()
      If text Is Nothing OrElse Not Regex.IsMatch(text, "^[A-Za-z_-]{2,10}::") Then Return If(text, "")
      Dim parts As String() = Split(text, "||")
      For Each part As String In parts
        Dim p As Integer = part.IndexOf("::")
        If p > 0 AndAlso String.Equals(part.Substring(0, p).Trim(), lang, StringComparison.OrdinalIgnoreCase) Then Return part.Substring(p + 2)
      Next
      Dim first As Integer = parts(0).IndexOf("::")
      Return If(first >= 0, parts(0).Substring(first + 2), parts(0))
    End Function

    ''' <summary>True when the IP fits the rule: an address, a pattern with * and ? or address/bits.</summary>
    Public Function isIPincluded(ip As String, rule As String) As Boolean
      If String.IsNullOrEmpty(ip) OrElse String.IsNullOrEmpty(rule) Then Return False
      If rule.Contains("/") Then
        Dim network As System.Net.IPAddress = Nothing, address As System.Net.IPAddress = Nothing, bits As Integer
        Dim parts As String() = rule.Split("/"c)
        If Not (System.Net.IPAddress.TryParse(parts(0), network) AndAlso System.Net.IPAddress.TryParse(ip, address) AndAlso Integer.TryParse(parts(1), bits)) Then Return False
        Dim a As Byte() = address.GetAddressBytes(), n As Byte() = network.GetAddressBytes()
        If a.Length <> n.Length Then Return False
        For i As Integer = 0 To a.Length - 1
          Dim keep As Integer = Math.Max(0, Math.Min(8, bits - i * 8))
          Dim mask As Integer = (&HFF00 >> keep) And &HFF
          If (a(i) And mask) <> (n(i) And mask) Then Return False
        Next
        Return True
      End If
      Return WildcardMatch(ip, rule)
    End Function

    ''' <summary>True when the host name fits the rule, a name with * and ? (case ignored).</summary>
    Public Function isHostnameIncluded(host As String, rule As String) As Boolean
      If String.IsNullOrEmpty(host) OrElse String.IsNullOrEmpty(rule) Then Return False
      Return WildcardMatch(host.TrimEnd("."c), rule.TrimEnd("."c))
    End Function

    Private Shared Function WildcardMatch(value As String, pattern As String) As Boolean
      Dim re As String = "^" & Regex.Escape(pattern.Trim()).Replace("\*", ".*").Replace("\?", ".") & "$"
      Return Regex.IsMatch(value.Trim(), re, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Overwrites the file with zeros, then deletes it; 40 when done, else 20 with the reason.</summary>
    Public Function DeleteFileSecure(filePath As String, ByRef errCode As Integer, ByRef errText As String) As Integer
      Try
        If File.Exists(filePath) Then
          Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Write)
            Dim zeros(65535) As Byte
            Dim left As Long = fs.Length
            While left > 0
              Dim n As Integer = CInt(Math.Min(left, zeros.Length))
              fs.Write(zeros, 0, n)
              left -= n
            End While
          End Using
          File.Delete(filePath)
        End If
        Return 40
      Catch ex As Exception
        errCode = 2700
        errText = ex.Message
        Return 20
      End Try
    End Function

    ''' <summary>One byte per character (the characters' low bytes).</summary>
    Public Function StrToBuf(text As String) As Byte()
      Return System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(If(text, ""))
    End Function

  End Class

End Namespace
