' STAND-IN for ComponentSpace.SAML2, the SAML 2.0 library that the SAML sign-on and logout classes
' call (no registry here serves it). Only the called members, doing the real work: SAML protocol
' messages read from and written to XML, enveloped XML signatures and xmlenc EncryptedID through
' System.Security.Cryptography.Xml, the HTTP-POST binding (auto-submitting form) and the
' HTTP-Redirect binding (deflate, base64 and a signed query string).
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Exceptions
Imports ComponentSpace.SAML2.Protocols

Namespace ComponentSpace.SAML2

  Friend Module SAMLXml
    Public Const ProtocolNS As String = "urn:oasis:names:tc:SAML:2.0:protocol"
    Public Const AssertionNS As String = "urn:oasis:names:tc:SAML:2.0:assertion"

    Public Function Child(parent As XmlElement, ns As String, name As String) As XmlElement
      For Each node As XmlNode In parent.ChildNodes
        If node.NodeType = XmlNodeType.Element AndAlso node.LocalName = name AndAlso node.NamespaceURI = ns Then Return CType(node, XmlElement)
      Next
      Return Nothing
    End Function

    Public Function Children(parent As XmlElement, ns As String, name As String) As List(Of XmlElement)
      Dim found As New List(Of XmlElement)
      For Each node As XmlNode In parent.ChildNodes
        If node.NodeType = XmlNodeType.Element AndAlso node.LocalName = name AndAlso node.NamespaceURI = ns Then found.Add(CType(node, XmlElement))
      Next
      Return found
    End Function

    ''' <summary>The attribute's value, or Nothing when it is absent.</summary>
    Public Function Attr(element As XmlElement, name As String) As String
      Return If(element.HasAttribute(name), element.GetAttribute(name), Nothing)
    End Function

    Public Function Parse(xml As String) As XmlElement
      Dim doc As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
      doc.LoadXml(xml)
      Return doc.DocumentElement
    End Function

    ''' <summary>The hash of an RSA signature algorithm URI (rsa-sha1, rsa-sha256, ...).</summary>
    Public Function HashOf(signatureAlgorithm As String) As HashAlgorithmName
      Select Case signatureAlgorithm
        Case SignedXml.XmlDsigRSASHA1Url : Return HashAlgorithmName.SHA1
        Case "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256" : Return HashAlgorithmName.SHA256
        Case "http://www.w3.org/2001/04/xmldsig-more#rsa-sha384" : Return HashAlgorithmName.SHA384
        Case "http://www.w3.org/2001/04/xmldsig-more#rsa-sha512" : Return HashAlgorithmName.SHA512
      End Select
      Throw New CryptographicException("Unsupported signature algorithm " & signatureAlgorithm)
    End Function
  End Module

End Namespace

Namespace ComponentSpace.SAML2.Exceptions

  Public Class SAMLEncryptionException
    Inherits Exception
    Public Sub New(message As String, inner As Exception)
      MyBase.New(message, inner)
    End Sub
  End Class

End Namespace

Namespace ComponentSpace.SAML2.Assertions

  ''' <summary>saml:Issuer, the sender's entity ID.</summary>
  Public Class Issuer
    Public Property NameIdentifier As String

    Public Sub New(entityId As String)
      NameIdentifier = entityId
    End Sub

    Public Function ToXml(doc As XmlDocument) As XmlElement
      Dim element As XmlElement = doc.CreateElement("saml", "Issuer", AssertionNS)
      element.InnerText = NameIdentifier
      Return element
    End Function
  End Class

  ''' <summary>saml:NameID, kept as the element it was made from so that its format and qualifiers travel with it.</summary>
  Public Class NameID
    Private ReadOnly m_xml As XmlElement

    Public Sub New(xml As XmlElement)
      m_xml = xml
    End Sub

    Public ReadOnly Property NameIdentifier As String
      Get
        Return m_xml.InnerText
      End Get
    End Property

    Public Function ToXml(doc As XmlDocument) As XmlElement
      Return CType(doc.ImportNode(m_xml, True), XmlElement)
    End Function
  End Class

  ''' <summary>saml:EncryptedID: the NameID as xenc:EncryptedData with its session key in an RSA-OAEP xenc:EncryptedKey.</summary>
  Public Class EncryptedID
    Private ReadOnly m_xml As XmlElement

    Public Sub New(xml As XmlElement)
      m_xml = xml
    End Sub

    Public Sub New(nameID As NameID, keyEncryptingKey As AsymmetricAlgorithm, encryptionMethod As EncryptionMethod, keyInfo As KeyInfo)
      Dim doc As New XmlDocument()
      m_xml = doc.CreateElement("saml", "EncryptedID", AssertionNS)
      doc.AppendChild(m_xml)
      Dim plain As XmlElement = nameID.ToXml(doc)
      Using sessionKey As SymmetricAlgorithm = NewCipher(encryptionMethod.KeyAlgorithm)
        Dim data As New EncryptedData With {.Type = EncryptedXml.XmlEncElementUrl, .EncryptionMethod = encryptionMethod}
        data.CipherData = New CipherData(New EncryptedXml().EncryptData(plain, sessionKey, False))
        Dim key As New EncryptedKey With {.EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncRSAOAEPUrl)}
        key.CipherData = New CipherData(EncryptedXml.EncryptKey(sessionKey.Key, CType(keyEncryptingKey, RSA), True))
        data.KeyInfo = If(keyInfo, New KeyInfo())
        data.KeyInfo.AddClause(New KeyInfoEncryptedKey(key))
        m_xml.AppendChild(doc.ImportNode(data.GetXml(), True))
      End Using
    End Sub

    Public Function ToXml(doc As XmlDocument) As XmlElement
      Return CType(doc.ImportNode(m_xml, True), XmlElement)
    End Function

    ''' <summary>The NameID, decrypted with the private key; dataEncryptionMethod Nothing = the method the message names.</summary>
    Public Function Decrypt(keyEncryptingKey As AsymmetricAlgorithm, dataEncryptionMethod As EncryptionMethod) As NameID
      Try
        Dim data As New EncryptedData()
        data.LoadXml(Child(m_xml, EncryptedXml.XmlEncNamespaceUrl, "EncryptedData"))
        Dim key As EncryptedKey = Nothing
        If data.KeyInfo IsNot Nothing Then
          For Each clause As KeyInfoClause In data.KeyInfo
            If TypeOf clause Is KeyInfoEncryptedKey Then key = CType(clause, KeyInfoEncryptedKey).EncryptedKey
          Next
        End If
        If key Is Nothing Then
          ' SAML also allows the xenc:EncryptedKey beside the xenc:EncryptedData.
          key = New EncryptedKey()
          key.LoadXml(Child(m_xml, EncryptedXml.XmlEncNamespaceUrl, "EncryptedKey"))
        End If
        Dim useOaep As Boolean = key.EncryptionMethod Is Nothing OrElse key.EncryptionMethod.KeyAlgorithm <> EncryptedXml.XmlEncRSA15Url
        Using cipher As SymmetricAlgorithm = NewCipher(If(dataEncryptionMethod, data.EncryptionMethod).KeyAlgorithm)
          cipher.Key = EncryptedXml.DecryptKey(key.CipherData.CipherValue, CType(keyEncryptingKey, RSA), useOaep)
          Return New NameID(Parse(Encoding.UTF8.GetString(New EncryptedXml().DecryptData(data, cipher))))
        End Using
      Catch ex As Exception
        Throw New SAMLEncryptionException("Failed to decrypt the encrypted ID: " & ex.Message, ex)
      End Try
    End Function

    Private Shared Function NewCipher(algorithm As String) As SymmetricAlgorithm
      If algorithm = EncryptedXml.XmlEncTripleDESUrl Then Return TripleDES.Create()
      Dim cipher As Aes = Aes.Create()
      Select Case algorithm
        Case EncryptedXml.XmlEncAES128Url : cipher.KeySize = 128
        Case EncryptedXml.XmlEncAES192Url : cipher.KeySize = 192
        Case EncryptedXml.XmlEncAES256Url : cipher.KeySize = 256
        Case Else : Throw New CryptographicException("Unsupported encryption algorithm " & algorithm)
      End Select
      Return cipher
    End Function
  End Class

End Namespace

Namespace ComponentSpace.SAML2.Protocols

  Public Class StatusCode
    Public Property Code As String
    Public Sub New(code As String)
      Me.Code = code
    End Sub
  End Class

  Public Class StatusMessage
    Public Property Message As String
    Public Sub New(message As String)
      Me.Message = message
    End Sub
  End Class

  Public Class StatusDetail
    Public Property Details As XmlNodeList
  End Class

  ''' <summary>samlp:Status.</summary>
  Public Class Status
    Public Property StatusCode As StatusCode
    Public Property StatusMessage As StatusMessage
    Public Property StatusDetail As StatusDetail

    Friend Shared Function FromXml(xml As XmlElement) As Status
      Dim status As New Status()
      ' Only the top-level StatusCode's Value is taken; a nested second-level samlp:StatusCode
      ' inside it is dropped in this stub, while the library's StatusCode keeps a subordinate
      ' StatusCode.
      Dim code As XmlElement = Child(xml, ProtocolNS, "StatusCode")
      If code IsNot Nothing Then status.StatusCode = New StatusCode(code.GetAttribute("Value"))
      Dim message As XmlElement = Child(xml, ProtocolNS, "StatusMessage")
      If message IsNot Nothing Then status.StatusMessage = New StatusMessage(message.InnerText)
      Dim detail As XmlElement = Child(xml, ProtocolNS, "StatusDetail")
      If detail IsNot Nothing Then status.StatusDetail = New StatusDetail With {.Details = detail.ChildNodes}
      Return status
    End Function

    Friend Function ToXml(doc As XmlDocument) As XmlElement
      Dim element As XmlElement = doc.CreateElement("samlp", "Status", ProtocolNS)
      Dim code As XmlElement = doc.CreateElement("samlp", "StatusCode", ProtocolNS)
      code.SetAttribute("Value", StatusCode.Code)
      element.AppendChild(code)
      If StatusMessage IsNot Nothing Then
        element.AppendChild(doc.CreateElement("samlp", "StatusMessage", ProtocolNS)).InnerText = StatusMessage.Message
      End If
      Return element
    End Function
  End Class

  Public Class SessionIndex
    Public Property Index As String
    Public Sub New(index As String)
      Me.Index = index
    End Sub
  End Class

  ''' <summary>What every SAML protocol message has: ID, Version, IssueInstant, Destination, Issuer.</summary>
  Public MustInherit Class ProtocolMessage
    Public Property ID As String = "_" & Guid.NewGuid().ToString("N")
    Public Property Destination As String
    Public Property Issuer As Issuer

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' This parsing constructor keeps only ID, Destination and the trimmed Issuer text; the
    ''' message's IssueInstant and Version are read nowhere, whereas the library's messages expose
    ''' IssueInstant as a property filled from the XML.
    ''' </summary>
    Protected Sub New(xml As XmlElement)
      ID = xml.GetAttribute("ID")
      Destination = Attr(xml, "Destination")
      Dim issuerXml As XmlElement = Child(xml, AssertionNS, "Issuer")
      If issuerXml IsNot Nothing Then Issuer = New Issuer(issuerXml.InnerText.Trim())
    End Sub

    ''' <summary>A samlp element of the given name with an ID and version 2.0.</summary>
    Protected Shared Function IsMessage(xml As XmlElement, name As String) As Boolean
      Return xml IsNot Nothing AndAlso xml.LocalName = name AndAlso xml.NamespaceURI = ProtocolNS AndAlso
        xml.GetAttribute("ID") <> "" AndAlso xml.GetAttribute("Version") = "2.0" AndAlso xml.GetAttribute("IssueInstant") <> ""
    End Function

    Public Function ToXml() As XmlElement
      Dim doc As New XmlDocument With {.PreserveWhitespace = True}
      Dim root As XmlElement = doc.CreateElement("samlp", If(TypeOf Me Is SAMLResponse, "Response", Me.GetType().Name), ProtocolNS)
      root.SetAttribute("xmlns:saml", AssertionNS)
      root.SetAttribute("ID", ID)
      root.SetAttribute("Version", "2.0")
      ' IssueInstant is always stamped with the current UTC time when serializing, so a parsed or
      ' re-sent message gets a new instant; the library instead writes the message's own
      ' IssueInstant property.
      root.SetAttribute("IssueInstant", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"))
      If Destination IsNot Nothing Then root.SetAttribute("Destination", Destination)
      doc.AppendChild(root)
      If Issuer IsNot Nothing Then root.AppendChild(Issuer.ToXml(doc))
      AddContent(root)
      Return root
    End Function

    Protected Overridable Sub AddContent(root As XmlElement)
    End Sub
  End Class

  ''' <summary>samlp:AuthnRequest.</summary>
  Public Class AuthnRequest
    Inherits ProtocolMessage
  End Class

  ''' <summary>The parts of a samlp:Response and a samlp:LogoutResponse.</summary>
  Public MustInherit Class StatusResponse
    Inherits ProtocolMessage
    Public Property InResponseTo As String
    Public Property Status As Status

    Protected Sub New()
    End Sub

    Protected Sub New(xml As XmlElement)
      MyBase.New(xml)
      InResponseTo = Attr(xml, "InResponseTo")
      Dim statusXml As XmlElement = Child(xml, ProtocolNS, "Status")
      If statusXml IsNot Nothing Then Status = Protocols.Status.FromXml(statusXml)
    End Sub

    Protected Shared Function IsStatusResponse(xml As XmlElement, name As String) As Boolean
      Return IsMessage(xml, name) AndAlso Child(xml, ProtocolNS, "Status") IsNot Nothing
    End Function

    Public Function IsSuccess() As Boolean
      Return Status IsNot Nothing AndAlso Status.StatusCode IsNot Nothing AndAlso Status.StatusCode.Code = "urn:oasis:names:tc:SAML:2.0:status:Success"
    End Function

    Protected Overrides Sub AddContent(root As XmlElement)
      If InResponseTo IsNot Nothing Then root.SetAttribute("InResponseTo", InResponseTo)
      If Status IsNot Nothing Then root.AppendChild(Status.ToXml(root.OwnerDocument))
    End Sub
  End Class

  ''' <summary>samlp:Response; Assertions holds its saml:Assertion elements.</summary>
  Public Class SAMLResponse
    Inherits StatusResponse
    Public ReadOnly Property Assertions As New List(Of Object)

    Public Sub New(xml As XmlElement)
      MyBase.New(xml)
      ' Only plain saml:Assertion elements are collected; saml:EncryptedAssertion elements are
      ' left out of Assertions in this stub, unlike the library, whose Assertions list also
      ' carries encrypted assertions.
      Assertions.AddRange(Children(xml, AssertionNS, "Assertion"))
    End Sub

    Public Shared Function IsValid(xml As XmlElement) As Boolean
      Return IsStatusResponse(xml, "Response")
    End Function
  End Class

  ''' <summary>samlp:LogoutResponse.</summary>
  Public Class LogoutResponse
    Inherits StatusResponse

    Public Sub New()
    End Sub

    Public Sub New(xml As XmlElement)
      MyBase.New(xml)
    End Sub

    Public Shared Function IsValid(xml As XmlElement) As Boolean
      Return IsStatusResponse(xml, "LogoutResponse")
    End Function
  End Class

  ''' <summary>samlp:LogoutRequest.</summary>
  Public Class LogoutRequest
    Inherits ProtocolMessage
    Public Property NameID As NameID
    Public Property EncryptedID As EncryptedID
    Public ReadOnly Property SessionIndexes As New List(Of SessionIndex)
    Public Property Reason As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The Reason attribute of a parsed LogoutRequest is not read here, so Reason stays Nothing,
    ''' unlike the library, which fills Reason from the XML.
    ''' </summary>
    Public Sub New(xml As XmlElement)
      MyBase.New(xml)
      Dim nameXml As XmlElement = Child(xml, AssertionNS, "NameID")
      If nameXml IsNot Nothing Then NameID = New NameID(nameXml)
      Dim encXml As XmlElement = Child(xml, AssertionNS, "EncryptedID")
      If encXml IsNot Nothing Then EncryptedID = New EncryptedID(encXml)
      For Each index As XmlElement In Children(xml, ProtocolNS, "SessionIndex")
        SessionIndexes.Add(New SessionIndex(index.InnerText.Trim()))
      Next
    End Sub

    Public Shared Function IsValid(xml As XmlElement) As Boolean
      Return IsMessage(xml, "LogoutRequest") AndAlso
        (Child(xml, AssertionNS, "NameID") IsNot Nothing OrElse Child(xml, AssertionNS, "EncryptedID") IsNot Nothing)
    End Function

    Protected Overrides Sub AddContent(root As XmlElement)
      Dim doc As XmlDocument = root.OwnerDocument
      If Reason IsNot Nothing Then root.SetAttribute("Reason", Reason)
      If EncryptedID IsNot Nothing Then
        root.AppendChild(EncryptedID.ToXml(doc))
      ElseIf NameID IsNot Nothing Then
        root.AppendChild(NameID.ToXml(doc))
      End If
      For Each index As SessionIndex In SessionIndexes
        root.AppendChild(doc.CreateElement("samlp", "SessionIndex", ProtocolNS)).InnerText = index.Index
      Next
    End Sub
  End Class

  ''' <summary>Enveloped XML signatures of SAML messages and assertions (a ds:Signature after the Issuer).</summary>
  Public NotInheritable Class SAMLMessageSignature

    Public Shared Sub Generate(xml As XmlElement, signingKey As AsymmetricAlgorithm, certificate As X509Certificate2,
                               inclusiveNamespacesPrefixList As String, digestMethod As String, signatureMethod As String)
      Dim signed As New SignedXml(xml) With {.SigningKey = signingKey}
      signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
      If Not String.IsNullOrEmpty(signatureMethod) Then signed.SignedInfo.SignatureMethod = signatureMethod
      Dim reference As New Reference("#" & xml.GetAttribute("ID"))
      reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
      reference.AddTransform(New XmlDsigExcC14NTransform(inclusiveNamespacesPrefixList))
      If Not String.IsNullOrEmpty(digestMethod) Then reference.DigestMethod = digestMethod
      signed.AddReference(reference)
      If certificate IsNot Nothing Then
        signed.KeyInfo = New KeyInfo()
        signed.KeyInfo.AddClause(New KeyInfoX509Data(certificate))
      End If
      signed.ComputeSignature()
      Dim signature As XmlNode = xml.OwnerDocument.ImportNode(signed.GetXml(), True)
      Dim issuerXml As XmlElement = Child(xml, AssertionNS, "Issuer")
      If issuerXml IsNot Nothing Then xml.InsertAfter(signature, issuerXml) Else xml.PrependChild(signature)
    End Sub

    Public Shared Function IsSigned(xml As XmlElement) As Boolean
      Return Child(xml, SignedXml.XmlDsigNamespaceUrl, "Signature") IsNot Nothing
    End Function

    ''' <summary>True when the element's own signature, whose one reference is the element itself, verifies with the certificate's key.</summary>
    Public Shared Function Verify(xml As XmlElement, certificate As X509Certificate2) As Boolean
      Dim signature As XmlElement = Child(xml, SignedXml.XmlDsigNamespaceUrl, "Signature")
      If signature Is Nothing OrElse certificate Is Nothing Then Return False
      Try
        Dim signed As New SignedXml(xml)
        signed.LoadXml(signature)
        If signed.SignedInfo.References.Count <> 1 OrElse CType(signed.SignedInfo.References(0), Reference).Uri <> "#" & xml.GetAttribute("ID") Then Return False
        Return signed.CheckSignature(certificate, True)
      Catch ex As CryptographicException
        Return False
      End Try
    End Function
  End Class

End Namespace

Namespace ComponentSpace.SAML2.Bindings

  ''' <summary>HTTP-POST: the message, base64, in a form that the browser posts on to the other party.</summary>
  Public NotInheritable Class HTTPPostBinding

    Public Shared Sub SendRequest(httpResponse As HttpResponse, url As String, samlMessage As XmlElement, relayState As String)
      Send(New HttpResponseWrapper(httpResponse), url, "SAMLRequest", samlMessage, relayState)
    End Sub

    Public Shared Sub SendResponse(httpResponse As HttpResponse, url As String, samlMessage As XmlElement, relayState As String)
      Send(New HttpResponseWrapper(httpResponse), url, "SAMLResponse", samlMessage, relayState)
    End Sub

    Friend Shared Sub Send(httpResponse As HttpResponseBase, url As String, field As String, samlMessage As XmlElement, relayState As String)
      Dim html As New StringBuilder()
      html.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""/><title>SAML</title></head>")
      html.Append("<body onload=""document.forms[0].submit()""><form method=""post"" action=""").Append(HttpUtility.HtmlAttributeEncode(url)).Append(""">")
      html.Append("<input type=""hidden"" name=""").Append(field).Append(""" value=""").Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(samlMessage.OuterXml))).Append("""/>")
      If Not String.IsNullOrEmpty(relayState) Then
        html.Append("<input type=""hidden"" name=""RelayState"" value=""").Append(HttpUtility.HtmlAttributeEncode(relayState)).Append("""/>")
      End If
      html.Append("<noscript><input type=""submit"" value=""Continue""/></noscript></form></body></html>")
      httpResponse.Clear()
      httpResponse.ContentType = "text/html"
      httpResponse.Cache.SetCacheability(HttpCacheability.NoCache)
      httpResponse.Write(html.ToString())
    End Sub

    ''' <summary>The posted SAMLRequest or SAMLResponse and RelayState; True when it is a request.</summary>
    Public Shared Function ReceiveMessage(httpRequest As HttpRequest, ByRef samlMessage As XmlElement, ByRef relayState As String) As Boolean
      Dim isRequest As Boolean = httpRequest.Form("SAMLRequest") IsNot Nothing
      Dim encoded As String = If(httpRequest.Form("SAMLRequest"), httpRequest.Form("SAMLResponse"))
      samlMessage = If(String.IsNullOrEmpty(encoded), Nothing, Parse(Encoding.UTF8.GetString(Convert.FromBase64String(encoded))))
      relayState = httpRequest.Form("RelayState")
      Return isRequest
    End Function
  End Class

  ''' <summary>HTTP-Redirect: the message deflated and base64 in the query string, which the sender's key signs.</summary>
  Public NotInheritable Class HTTPRedirectBinding

    Public Shared Sub SendRequest(httpResponse As HttpResponse, url As String, samlMessage As XmlElement, relayState As String, signingKey As AsymmetricAlgorithm, signatureAlgorithm As String)
      Send(New HttpResponseWrapper(httpResponse), url, "SAMLRequest", samlMessage, relayState, signingKey, signatureAlgorithm)
    End Sub

    Public Shared Sub SendResponse(httpResponse As HttpResponse, url As String, samlMessage As XmlElement, relayState As String, signingKey As AsymmetricAlgorithm, signatureAlgorithm As String)
      Send(New HttpResponseWrapper(httpResponse), url, "SAMLResponse", samlMessage, relayState, signingKey, signatureAlgorithm)
    End Sub

    Friend Shared Sub Send(httpResponse As HttpResponseBase, url As String, field As String, samlMessage As XmlElement, relayState As String, signingKey As AsymmetricAlgorithm, signatureAlgorithm As String)
      Dim deflated As New MemoryStream()
      Using deflater As New DeflateStream(deflated, CompressionMode.Compress)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(samlMessage.OuterXml)
        deflater.Write(bytes, 0, bytes.Length)
      End Using
      Dim query As String = field & "=" & HttpUtility.UrlEncode(Convert.ToBase64String(deflated.ToArray()))
      If Not String.IsNullOrEmpty(relayState) Then query &= "&RelayState=" & HttpUtility.UrlEncode(relayState)
      If signingKey IsNot Nothing Then
        If String.IsNullOrEmpty(signatureAlgorithm) Then signatureAlgorithm = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
        query &= "&SigAlg=" & HttpUtility.UrlEncode(signatureAlgorithm)
        Dim signature As Byte() = CType(signingKey, RSA).SignData(Encoding.UTF8.GetBytes(query), HashOf(signatureAlgorithm), RSASignaturePadding.Pkcs1)
        query &= "&Signature=" & HttpUtility.UrlEncode(Convert.ToBase64String(signature))
      End If
      httpResponse.Redirect(url & If(url.Contains("?"), "&", "?") & query, False)
    End Sub

    ''' <summary>The raw (still encoded) query-string values, by name.</summary>
    Private Shared Function RawQuery(httpRequest As HttpRequest) As Dictionary(Of String, String)
      Dim values As New Dictionary(Of String, String)
      Dim raw As String = httpRequest.RawUrl
      If raw.Contains("?") Then
        For Each pair As String In raw.Substring(raw.IndexOf("?"c) + 1).Split("&"c)
          Dim eq As Integer = pair.IndexOf("="c)
          If eq > 0 AndAlso Not values.ContainsKey(pair.Substring(0, eq)) Then values(pair.Substring(0, eq)) = pair.Substring(eq + 1)
        Next
      End If
      Return values
    End Function

    ''' <summary>The SAMLRequest or SAMLResponse of the query string, inflated, and RelayState; True when it is a request.</summary>
    Public Shared Function ReceiveMessage(httpRequest As HttpRequest, ByRef samlMessage As XmlElement, ByRef relayState As String) As Boolean
      Dim isRequest As Boolean = httpRequest.QueryString("SAMLRequest") IsNot Nothing
      Dim encoded As String = If(httpRequest.QueryString("SAMLRequest"), httpRequest.QueryString("SAMLResponse"))
      samlMessage = Nothing
      If Not String.IsNullOrEmpty(encoded) Then
        Using inflater As New DeflateStream(New MemoryStream(Convert.FromBase64String(encoded)), CompressionMode.Decompress), reader As New StreamReader(inflater, Encoding.UTF8)
          samlMessage = Parse(reader.ReadToEnd())
        End Using
      End If
      relayState = httpRequest.QueryString("RelayState")
      Return isRequest
    End Function

    Public Shared Function IsSigned(httpRequest As HttpRequest) As Boolean
      Return httpRequest.QueryString("Signature") IsNot Nothing
    End Function

    ''' <summary>Verifies the query string's Signature over SAMLRequest/SAMLResponse, RelayState and SigAlg as they were sent.</summary>
    Public Shared Function VerifySignature(httpRequest As HttpRequest, key As AsymmetricAlgorithm) As Boolean
      Dim raw As Dictionary(Of String, String) = RawQuery(httpRequest)
      If Not raw.ContainsKey("Signature") OrElse Not raw.ContainsKey("SigAlg") Then Return False
      Dim signedPart As New List(Of String)
      For Each name As String In {"SAMLRequest", "SAMLResponse", "RelayState", "SigAlg"}
        If raw.ContainsKey(name) Then signedPart.Add(name & "=" & raw(name))
      Next
      Try
        Return CType(key, RSA).VerifyData(Encoding.UTF8.GetBytes(String.Join("&", signedPart)), Convert.FromBase64String(HttpUtility.UrlDecode(raw("Signature"))),
                                          HashOf(HttpUtility.UrlDecode(raw("SigAlg"))), RSASignaturePadding.Pkcs1)
      Catch ex As Exception When TypeOf ex Is CryptographicException OrElse TypeOf ex Is FormatException
        Return False
      End Try
    End Function
  End Class

End Namespace

Namespace ComponentSpace.SAML2.Profiles.SSOBrowser

  ''' <summary>The service provider's side of web browser single sign-on: the AuthnRequest to the identity provider.</summary>
  Public NotInheritable Class ServiceProvider

    Public Shared Sub SendAuthnRequestByHTTPPost(httpResponse As HttpResponseBase, singleSignOnServiceUrl As String, authnRequest As XmlElement, relayState As String)
      Bindings.HTTPPostBinding.Send(httpResponse, singleSignOnServiceUrl, "SAMLRequest", authnRequest, relayState)
    End Sub

    Public Shared Sub SendAuthnRequestByHTTPRedirect(httpResponse As HttpResponseBase, singleSignOnServiceUrl As String, authnRequest As XmlElement, relayState As String,
                                                     signingKey As AsymmetricAlgorithm, signatureAlgorithm As String)
      Bindings.HTTPRedirectBinding.Send(httpResponse, singleSignOnServiceUrl, "SAMLRequest", authnRequest, relayState, signingKey, signatureAlgorithm)
    End Sub
  End Class

End Namespace
