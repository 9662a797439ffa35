Imports System.IO
Imports System.IO.Compression

Namespace ValvoVex.DMZ.Core.Compression

  ''' <summary>XML sent compressed: DEFLATE, then base64.</summary>
  Public Class Xml

    ''' <summary>Base64 text of DEFLATE-compressed XML, parsed safely (no DTD, no outside resources).</summary>
    Public Shared Function InflateXmlDocumentFromBase64String(base64 As String) As XmlDocument
      Using input As New DeflateStream(New MemoryStream(Convert.FromBase64String(base64)), CompressionMode.Decompress),
            reader As New StreamReader(input, Text.Encoding.UTF8)
        Return Core.Xml.GetSafeNonValidatingXmlDocumentFromString(reader.ReadToEnd())
      End Using
    End Function

  End Class

End Namespace
