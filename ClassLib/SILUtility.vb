Imports System.IO
Imports System.Xml.Xsl
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The page helpers (objUtility): XSL views, XML text, cleaning of request values.</summary>
  Partial Public Class SILUtility

    ''' <summary>The folder XMerge takes its stylesheets from.</summary>
    Public Property XSLPath As String = SystemSettings.XSLPathRoot

    Private Shared ReadOnly m_transforms As New Dictionary(Of String, XslCompiledTransform)

    ''' <summary>Transforms the XML text with the named stylesheet under XSLPath.</summary>
    Public Function XMerge(xml As String, xslFileName As String) As String
      Dim xslFile As String = Path.Combine(XSLPath, xslFileName)
      Dim transform As XslCompiledTransform = Nothing
      SyncLock m_transforms
        If Not m_transforms.TryGetValue(xslFile, transform) Then
          transform = New XslCompiledTransform()
          transform.Load(xslFile)
          m_transforms(xslFile) = transform
        End If
      End SyncLock
      Dim doc As New XmlDocument()
      doc.LoadXml(xml)
      Using writer As New Utf8StringWriter()
        transform.Transform(doc, Nothing, writer)
        Return writer.ToString()
      End Using
    End Function

    Private Class Utf8StringWriter
      Inherits StringWriter
      Public Overrides ReadOnly Property Encoding As Text.Encoding
        Get
          Return Text.Encoding.UTF8
        End Get
      End Property
    End Class

    ''' <summary>The program's error page for an exception, through the exception.xsl view.</summary>
    Public Function MakeExceptionPage(ex As Exception, relativePath As String) As String
      Dim message As String = If(ex Is Nothing, "", ex.Message)
      Dim detail As String = ""
      If ex IsNot Nothing AndAlso SystemSettings.GetSetting("ShowSystemErrorMessages", "0") = "1" Then detail = ex.ToString()
      Return XMerge(MakeTag("Exception", MakeTag("RelPath", XHTMLClean(relativePath, True)), MakeTag("Message", XHTMLClean(message, True)), MakeTag("Detail", XHTMLClean(detail, True))), "exception.xsl")
    End Function

    ''' <summary>&lt;name&gt;content...&lt;/name&gt;; the content goes in as it is given.</summary>
    Public Shared Function MakeTag(name As String, ParamArray content As Object()) As String
      Dim sb As New Text.StringBuilder()
      MakeTag(sb, name, content)
      Return sb.ToString()
    End Function

    Public Shared Sub MakeTag(sb As Text.StringBuilder, name As String, ParamArray content As Object())
      sb.Append("<").Append(name).Append(">")
      For Each part As Object In content
        sb.Append(CStr(part))
      Next
      sb.Append("</").Append(name).Append(">")
    End Sub

    ''' <summary>Escapes text for XML and XHTML output; Nothing gives "".</summary>
    Public Shared Function XHTMLClean(text As String, Optional escapeQuotes As Boolean = True) As String
      If text Is Nothing Then Return ""
      text = text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
      If escapeQuotes Then text = text.Replace("""", "&quot;").Replace("'", "&#39;")
      Return text
    End Function

    Public Shared Function XHTMLUnClean(text As String) As String
      If text Is Nothing Then Return ""
      Return text.Replace("&#39;", "'").Replace("&quot;", """").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&")
    End Function

    ''' <summary>Drops the characters that script injection needs.</summary>
    Public Shared Function RemoveHarmfulXSSChars(text As String) As String
      If text Is Nothing Then Return ""
      Return CustomClean(text, "<>""'%;()&+`", False)
    End Function

    ''' <summary>Keeps only the allowed characters of the input.</summary>
    Public Shared Function CustomClean(allowedChars As String, input As String) As String
      Return CustomClean(input, allowedChars, True)
    End Function

    Private Shared Function CustomClean(input As String, chars As String, keep As Boolean) As String
      If input Is Nothing Then Return ""
      Dim sb As New Text.StringBuilder()
      For Each c As Char In input
        If chars.IndexOf(c) >= 0 = keep Then sb.Append(c)
      Next
      Return sb.ToString()
    End Function

    ''' <summary>
    ''' A page asked for with extra path after its name (page.aspx/more) is sent to the page itself;
    ''' True tells the caller that the response is done.
    ''' </summary>
    Public Shared Function RedirectIfPathInfo(request As HttpRequest, response As HttpResponse, application As HttpApplication) As Boolean
      If String.IsNullOrEmpty(request.PathInfo) Then Return False
      response.Redirect(request.FilePath, False)
      application.CompleteRequest()
      Return True
    End Function

    Public Shared Function StrToBool(value As String) As Boolean
      If value Is Nothing Then Return False
      value = value.Trim().ToLower()
      Return value = "1" OrElse value = "true" OrElse value = "yes" OrElse value = "on" OrElse value = "-1"
    End Function

    Public Shared Function IntToBool(value As Integer) As Boolean
      Return value <> 0
    End Function

    Public Shared Function BoolToStr(value As Boolean) As String
      Return If(value, "1", "0")
    End Function

  End Class

End Namespace
