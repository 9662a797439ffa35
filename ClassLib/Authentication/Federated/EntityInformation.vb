Imports System.Security.Cryptography.X509Certificates

Namespace ValvoVex.DMZ.ClassLib.Authentication.Federated

  ''' <summary>A SAML endpoint's binding (samlendpoints.Binding).</summary>
  Public Enum BindingTypes
    HTTPPost = 1
    HTTPRedirect = 2
  End Enum

  ''' <summary>The kind of an outstanding request kept for the InResponseTo check (samlmessagerefs.RefType).</summary>
  Public Enum SAMLMessageReferenceTypes
    LOGIN_REQUEST = 1
    LOGOUT_REQUEST = 2
  End Enum

  ''' <summary>Debug log levels of the SAML logout handler.</summary>
  Public Enum LogLevels
    ErrorsAndExceptions = 30
    LogImportantInfoRareEvent = 50
    LogMostlyAdminInfoDebugging = 60
  End Enum

  ''' <summary>A certificate of a SAML entity (samlcerts); ours carries its private key.</summary>
  Public Class CertificateInformation
    Public Property Cert As X509Certificate2
    Public Property Enabled As Boolean

    ''' <summary>Enabled and within its validity dates.</summary>
    Public Function IsValid() As Boolean
      Return Enabled AndAlso Cert.NotBefore <= DateTime.Now AndAlso DateTime.Now <= Cert.NotAfter
    End Function
  End Class

  ''' <summary>A single sign-on or single logout service of an identity provider (samlendpoints).</summary>
  Public Class EndpointInformation
    Public Property EndPoint As String
    Public Property Binding As BindingTypes
    Public Property Enabled As Boolean
  End Class

  ''' <summary>A SAML entity of the organisation (samlentities): our service provider or an identity provider.</summary>
  Public MustInherit Class EntityInformation
    Public Property DatabaseID As String
    Public Property EntityID As String
    Public Property Name As String
    Public ReadOnly Property SigningCertificates As New List(Of CertificateInformation)
    Public ReadOnly Property EncryptionCertificates As New List(Of CertificateInformation)

    Public Function getSigningCertificates(validOnly As Boolean) As List(Of CertificateInformation)
      Return SigningCertificates.FindAll(Function(c) Not validOnly OrElse c.IsValid())
    End Function

    Public Function getFirstSigningCertificate(validOnly As Boolean) As CertificateInformation
      Return getSigningCertificates(validOnly).FirstOrDefault()
    End Function

    Public Function getFirstEncryptionCertificate(validOnly As Boolean) As CertificateInformation
      Return EncryptionCertificates.Find(Function(c) Not validOnly OrElse c.IsValid())
    End Function
  End Class

  Public Class SPInformation
    Inherits EntityInformation
  End Class

  Public Class IdPInformation
    Inherits EntityInformation
    Public ReadOnly Property SingleSignonEndpoints As New List(Of EndpointInformation)
    Public ReadOnly Property SingleLogoutEndpoints As New List(Of EndpointInformation)

    ''' <summary>&lt;IdP&gt; with its ID, Name and EntityID.</summary>
    Public Function ToXML(doc As XmlDocument, unused As Boolean) As XmlElement
      Dim idp As XmlElement = doc.CreateElement("IdP")
      idp.AppendChild(doc.CreateElement("ID")).InnerText = DatabaseID
      idp.AppendChild(doc.CreateElement("Name")).InnerText = Name
      idp.AppendChild(doc.CreateElement("EntityID")).InnerText = EntityID
      Return idp
    End Function
  End Class

End Namespace
