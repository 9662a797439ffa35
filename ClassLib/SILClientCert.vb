Imports System.Security.Cryptography.X509Certificates

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The request's client certificate: the one the browser gave the web server over TLS (nginx
  ''' passes it as X-SSL-Client-Cert, a URL-escaped PEM, and drops any such header of the client), or
  ''' one a gateway in front forwards in X-Gateway-Client-Cert (to be believed only from a trusted
  ''' address).
  ''' </summary>
  Public Class SILClientCert

    Private ReadOnly m_cert As X509Certificate2
    Private ReadOnly m_fromGateway As Boolean

    Public Sub New(request As HttpRequest)
      Dim direct As X509Certificate2 = FromHeader(request.Headers("X-SSL-Client-Cert"))
      If direct IsNot Nothing Then
        m_cert = direct
      Else
        m_cert = FromHeader(request.Headers("X-Gateway-Client-Cert"))
        m_fromGateway = m_cert IsNot Nothing
      End If
    End Sub

    Private Shared Function FromHeader(value As String) As X509Certificate2
      If String.IsNullOrEmpty(value) Then Return Nothing
      Dim pem As String = Uri.UnescapeDataString(value)
      Dim body As String = pem.Replace("-----BEGIN CERTIFICATE-----", "").Replace("-----END CERTIFICATE-----", "")
      Try
        Return New X509Certificate2(Convert.FromBase64String(body.Trim()))
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is Security.Cryptography.CryptographicException
        Return Nothing
      End Try
    End Function

    Public ReadOnly Property IsPresent As Boolean
      Get
        Return m_cert IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property IsClientCertificatePresent As Boolean
      Get
        Return m_cert IsNot Nothing AndAlso Not m_fromGateway
      End Get
    End Property

    Public ReadOnly Property IsGateWayCertificatePresent As Boolean
      Get
        Return m_fromGateway
      End Get
    End Property

    Public Function GetX509Certificate2() As X509Certificate2
      Return m_cert
    End Function

  End Class

End Namespace
