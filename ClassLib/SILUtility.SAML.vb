Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

Namespace ValvoVex.DMZ.ClassLib

  ' The helpers of the SAML sign-on page and binding handlers.
  Partial Public Class SILUtility

    ''' <summary>
    ''' The XML-DSig digest and signature methods that suit the certificate: SHA-1 for a certificate
    ''' signed with SHA-1, else SHA-256 (also when there is no certificate).
    ''' </summary>
    Public Shared Sub SetXmlDigestSignatureAlgorithmsFromCert(cert As X509Certificate2, ByRef digestMethod As String, ByRef signatureMethod As String)
      If cert IsNot Nothing AndAlso cert.SignatureAlgorithm.Value = "1.2.840.113549.1.1.5" Then
        digestMethod = SignedXml.XmlDsigSHA1Url
        signatureMethod = SignedXml.XmlDsigRSASHA1Url
      Else
        digestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
        signatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
      End If
    End Sub

    ''' <summary>The sign-on page's URL under the organisation's base URL, or under this application when the organisation has none.</summary>
    Public Function GetURLHuman(baseURL As String) As String
      If String.IsNullOrEmpty(baseURL) Then
        baseURL = siGlobs.MyRequest.Url.GetLeftPart(UriPartial.Authority) & siGlobs.MyRequest.ApplicationPath
      End If
      Return baseURL.TrimEnd("/"c) & "/human.aspx"
    End Function

    Public Function CookiesContains(cookies As HttpCookieCollection, name As String) As Boolean
      Return Array.IndexOf(cookies.AllKeys, name) >= 0
    End Function

    Public Shared Sub MakeCDataTag(sb As Text.StringBuilder, name As String, content As String)
      sb.Append(MakeCDataTag(name, content))
    End Sub

    ''' <summary>Puts the builder's text inside &lt;name&gt;...&lt;/name&gt;.</summary>
    Public Shared Sub WrapWithTag(sb As Text.StringBuilder, name As String)
      sb.Insert(0, "<" & name & ">").Append("</" & name & ">")
    End Sub

  End Class

End Namespace
