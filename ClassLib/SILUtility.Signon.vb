Imports System.Security.Cryptography.X509Certificates

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUtility

    Public Shared Function MakeCertWrapperFromRequest(request As HttpRequest) As SILClientCert
      Return New SILClientCert(request)
    End Function

    ''' <summary>The status box the pages show (kind "Info" or "Warning"), as HTML.</summary>
    Public Function MakeStatusHTML(kind As String, message As String, unused3 As String, unused4 As String) As String
      Return "<div class=""status status" & XHTMLClean(kind) & """>" & XHTMLClean(message) & "</div>"
    End Function

  End Class

End Namespace
