Imports System.IO

Namespace ValvoVex.DMZ.Core

  ''' <summary>XML parsing that neither processes a DTD nor resolves outside resources.</summary>
  Public Class Xml

    Private Shared Function SafeSettings() As XmlReaderSettings
      Return New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .ValidationType = ValidationType.None}
    End Function

    Public Shared Function GetSafeNonValidatingXmlReader(input As Stream) As XmlReader
      Return XmlReader.Create(input, SafeSettings())
    End Function

    Public Shared Function GetSafeNonValidatingXmlDocumentFromString(text As String) As XmlDocument
      Dim doc As New XmlDocument With {.XmlResolver = Nothing}
      Using reader As XmlReader = XmlReader.Create(New StringReader(text), SafeSettings())
        doc.Load(reader)
      End Using
      Return doc
    End Function

  End Class

  ''' <summary>The logger the library code writes to (the request's objDebug).</summary>
  Public Class LogUtility
    Public Shared Property Logger As ValvoVex.DMZ.ClassLib.SILDebug
  End Class

End Namespace
