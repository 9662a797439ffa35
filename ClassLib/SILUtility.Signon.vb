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

    ''' <summary>The value of one field (e.g. "CN") of a distinguished name such as "CN=jo, O=Acme"; "" when absent.</summary>
    Public Function ExtractFieldFromCertSubject(dn As String, field As String) As String
      Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(If(dn, ""),
        "(?:^|[,;+])\s*" & Text.RegularExpressions.Regex.Escape(field) & "\s*=\s*(""(?:[^""]|"""")*""|[^,;+]*)", Text.RegularExpressions.RegexOptions.IgnoreCase)
      If Not m.Success Then Return ""
      Dim value As String = m.Groups(1).Value.Trim()
      If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2).Replace("""""", """")
      Return value
    End Function

    ''' <summary>The certificate's subject alternative name that names a user: its UPN, else its e-mail address.</summary>
    Public Function ExtractSubjectAlternativeNameFromCert(cert As X509Certificate2) As String
      Dim name As String = cert.GetNameInfo(X509NameType.UpnName, False)
      If String.IsNullOrEmpty(name) Then name = cert.GetNameInfo(X509NameType.EmailName, False)
      Return If(name, "")
    End Function

  End Class

End Namespace
