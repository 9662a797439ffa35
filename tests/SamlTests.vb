Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports Xunit

''' <summary>
''' SAML single sign-on and single logout of an organisation, with the identity provider played by
''' the test: its key pair and ours are made here with openssl, its messages by hand.
''' </summary>
Public Class SamlTests

  ''' <summary>
  ''' Plays a SAML identity provider against an organisation's service provider. MakePfx creates
  ''' both key pairs once through openssl, and MakeOrg stores ours, the IdP's certificate and the
  ''' IdP endpoints. Message and Sign build and sign the IdP's protocol messages, and MakeResponse
  ''' wraps a signed assertion for a given AuthnRequest ID. SignOn reads the AuthnRequest from the
  ''' auto-posting form, answers it and posts the Response with the form's RelayState; Follow then
  ''' takes the 302 on the same Web, so its session carries over. What the IdP sends is posted
  ''' base64; what the service sends back by HTTP-Redirect is checked and inflated by Redirected.
  ''' </summary>
  Private Const IdPEntity As String = "https://idp.example.test/"
  Private Const SSOUrl As String = "https://idp.example.test/sso"
  Private Const SLOUrl As String = "https://idp.example.test/slo"
  Private Const SAMLP As String = "urn:oasis:names:tc:SAML:2.0:protocol"
  Private Const SAML As String = "urn:oasis:names:tc:SAML:2.0:assertion"
  Private Const Success As String = "urn:oasis:names:tc:SAML:2.0:status:Success"

  ''' <summary>
  ''' Shared field initialisers run in the order written, so both PKCS#12 blobs exist before the
  ''' certificates below load them.
  ''' </summary>
  Private Shared ReadOnly IdPPfx As Byte() = MakePfx("idp")
  Private Shared ReadOnly SPPfx As Byte() = MakePfx("dmz")
  ''' <summary>
  ''' The certificates are loaded Exportable because IdPCert is exported for the database and SPPfx
  ''' is stored whole.
  ''' </summary>
  Private Shared ReadOnly IdPCert As New X509Certificate2(IdPPfx, "", X509KeyStorageFlags.Exportable)
  Private Shared ReadOnly SPCert As New X509Certificate2(SPPfx, "", X509KeyStorageFlags.Exportable)

  ''' <summary>A self-signed certificate with its private key as PKCS#12, made with openssl in a temporary folder.</summary>
  Private Shared Function MakePfx(name As String) As Byte()
    Dim dir As String = Path.Combine(Path.GetTempPath(), "samltest-" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(dir)
    Try
      ' The first command makes a 2048-bit RSA key and a self-signed certificate valid for 2 days.
      ' The second packs them into k.pfx with 3DES encryption and a SHA-1 MAC.
      For Each args As String In {"req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj /CN=" & name,
                                  "pkcs12 -export -in c.pem -inkey k.pem -out k.pfx -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1"}
        Using p As Process = Process.Start(New ProcessStartInfo("openssl", args) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True})
          ' Standard error is read to the end before waiting, so a full redirected pipe cannot
          ' block openssl while the test waits for it to exit.
          p.StandardError.ReadToEnd()
          p.WaitForExit()
        End Using
      Next
      Return File.ReadAllBytes(Path.Combine(dir, "k.pfx"))
    Finally
      ' The Finally block removes the folder and its private key file even when reading k.pfx
      ' throws.
      Directory.Delete(dir, True)
    End Try
  End Function

  Private Shared Function Insert(sql As String, ParamArray args As Object()) As Integer
    ' LAST_INSERT_ID() is appended so every caller gets the new row's ID without writing it.
    Return CInt(Web.Sql(sql & "; SELECT LAST_INSERT_ID()", args))
  End Function

  ''' <summary>
  ''' A new organisation with our service provider (signing with SPPfx), identity providers named
  ''' IdP1.. (the first is IdPEntity with its single sign-on service on the binding, single logout by
  ''' SOAP, which we do not speak, then by HTTP-Redirect) and the user "saml-&lt;org&gt;" whom they
  ''' assert; answers the organisation's ID.
  ''' </summary>
  Private Shared Function MakeOrg(ssoBinding As Integer, Optional idps As Integer = 1) As Integer
    Dim org As Integer = Insert("INSERT INTO institutions (Name) VALUES ('SAML test')")
    ' The service provider's entity ID is BaseUrl plus "/sp". MakeResponse puts the same value in
    ' the Audience, so the two must stay alike.
    Dim sp As Integer = Insert("INSERT INTO samlentities (InstID, EntityType, EntityID, Name) VALUES (@p0, 0, @p1, 'DMZ')", org, Web.BaseUrl & "/sp")
    ' Our certificate is stored as the whole PKCS#12 with its private key, so the service can
    ' sign. The IdP's is stored as the public certificate only.
    Web.Sql("INSERT INTO samlcerts (EntityRowID, CertUse, CertData) VALUES (@p0, 1, @p1)", sp, Convert.ToBase64String(SPPfx))
    For i As Integer = 1 To idps
      Dim idp As Integer = Insert("INSERT INTO samlentities (InstID, EntityType, EntityID, Name) VALUES (@p0, 1, @p1, @p2)", org, If(i = 1, IdPEntity, IdPEntity & i), "IdP" & i)
      Web.Sql("INSERT INTO samlcerts (EntityRowID, CertUse, CertData) VALUES (@p0, 1, @p1)", idp, Convert.ToBase64String(IdPCert.Export(X509ContentType.Cert)))
      ' Sign-on is service 1 on the chosen binding at SSOUrl plus the index, for example
      ' ".../sso1". Logout is service 2, first on binding 4 and then on binding 2, both at SLOUrl.
      Web.Sql("INSERT INTO samlendpoints (EntityRowID, Service, Binding, URL) VALUES (@p0, 1, @p1, @p2), (@p0, 2, 4, @p3), (@p0, 2, 2, @p3)", idp, ssoBinding, SSOUrl & i, SLOUrl)
    Next
    ' For organisation 42 this gives Username "42-saml" and LoginName "saml-42". No password is
    ' set, so only the asserted NameID signs this user on.
    Web.Sql("INSERT INTO users (Username, LoginName, InstID, RealName) VALUES (CONCAT(@p0, '-saml'), CONCAT('saml-', @p0), @p0, 'SAML user')", org)
    Return org
  End Function

  ''' <summary>The IdP's signature over the element (enveloped, after its Issuer).</summary>
  Private Shared Function Sign(doc As XmlDocument) As XmlDocument
    ' The signature covers the whole document element: RSA-SHA256, exclusive canonicalisation, and
    ' a reference to its ID.
    Dim signed As New SignedXml(doc.DocumentElement) With {.SigningKey = IdPCert.PrivateKey}
    signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
    signed.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
    Dim reference As New Reference("#" & doc.DocumentElement.GetAttribute("ID")) With {.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"}
    ' The enveloped transform leaves the Signature element out of the digest, so inserting it
    ' afterwards does not invalidate it.
    reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
    reference.AddTransform(New XmlDsigExcC14NTransform())
    signed.AddReference(reference)
    signed.ComputeSignature()
    ' Message always writes the Issuer as the first child with no whitespace before it. Placing
    ' the signature after FirstChild therefore puts it right after the Issuer, where the SAML
    ' schema expects it.
    doc.DocumentElement.InsertAfter(doc.ImportNode(signed.GetXml(), True), doc.DocumentElement.FirstChild)
    Return doc
  End Function

  ''' <summary>A samlp message from the IdP: ID, version, time, destination, issuer, then the content.</summary>
  Private Shared Function Message(name As String, destination As String, issuer As String, attributes As String, content As String) As XmlDocument
    ' Whitespace is preserved so the bytes that were signed are the bytes that get serialised and
    ' sent.
    Dim doc As New XmlDocument With {.PreserveWhitespace = True}
    ' The ID is "_" followed by a GUID, because an XML ID may not start with a digit. The time
    ' format writes a UTC time with the literal letters T and Z.
    doc.LoadXml(String.Format("<samlp:{0} xmlns:samlp=""{1}"" xmlns:saml=""{2}"" ID=""_{3}"" Version=""2.0"" IssueInstant=""{4:yyyy-MM-ddTHH:mm:ssZ}"" Destination=""{5}"" {6}><saml:Issuer>{7}</saml:Issuer>{8}</samlp:{0}>",
                              name, SAMLP, SAML, Guid.NewGuid().ToString("N"), DateTime.UtcNow, destination, attributes, issuer, content))
    Return doc
  End Function

  Private Shared Function StatusXml(code As String) As String
    Return "<samlp:Status><samlp:StatusCode Value=""" & code & """/></samlp:Status>"
  End Function

  ''' <summary>The IdP's signed Response to the AuthnRequest, asserting the user with the session index "idx".</summary>
  Private Shared Function MakeResponse(org As Integer, inResponseTo As String, Optional issuer As String = IdPEntity) As XmlDocument
    ' The assertion is valid from a minute ago to five minutes ahead, with its audience at our
    ' "/sp" entity and SessionIndex "idx". Only the enclosing Response is signed, not the
    ' assertion.
    Dim assertion As String = String.Format("<saml:Assertion ID=""_a{0}"" Version=""2.0"" IssueInstant=""{1:yyyy-MM-ddTHH:mm:ssZ}""><saml:Issuer>{2}</saml:Issuer>" &
      "<saml:Subject><saml:NameID>saml-{3}</saml:NameID></saml:Subject><saml:Conditions NotBefore=""{4:yyyy-MM-ddTHH:mm:ssZ}"" NotOnOrAfter=""{5:yyyy-MM-ddTHH:mm:ssZ}"">" &
      "<saml:AudienceRestriction><saml:Audience>{6}/sp</saml:Audience></saml:AudienceRestriction></saml:Conditions><saml:AuthnStatement AuthnInstant=""{1:yyyy-MM-ddTHH:mm:ssZ}"" SessionIndex=""idx""/></saml:Assertion>",
      Guid.NewGuid().ToString("N"), DateTime.UtcNow, issuer, org, DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow.AddMinutes(5), Web.BaseUrl)
    ' InResponseTo ties the Response to the AuthnRequest ID read from our form. Without it the
    ' answer would not match a request we sent.
    Return Sign(Message("Response", Web.BaseUrl & "/" & org & "/saml-sso-post.ashx", issuer, "InResponseTo=""" & inResponseTo & """", StatusXml(Success) & assertion))
  End Function

  Private Shared Function B64(doc As XmlDocument) As String
    ' POST-binding messages are plain base64 of the UTF-8 XML, without the deflate the redirect
    ' binding uses.
    Return Convert.ToBase64String(Encoding.UTF8.GetBytes(doc.OuterXml))
  End Function

  ''' <summary>A hidden field of an auto-posting form.</summary>
  Private Shared Function Field(form As String, name As String) As String
    ' The pattern expects the name attribute directly before value. When there is no match,
    ' Groups(1).Value is "", so a missing field gives an empty string.
    Return HttpUtility.HtmlDecode(Regex.Match(form, "name=""" & name & """ value=""([^""]*)""").Groups(1).Value)
  End Function

  Private Shared Function Posted(form As String) As XmlElement
    Dim doc As New XmlDocument With {.PreserveWhitespace = True}
    doc.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(Field(form, "SAMLRequest"))))
    Return doc.DocumentElement
  End Function

  ''' <summary>The message of an HTTP-Redirect URL, after its query signature was checked with our certificate and the algorithm it names.</summary>
  Private Shared Function Redirected(location As Uri, field As String) As XmlElement
    Dim raw As String = location.Query.TrimStart("?"c)
    ' The redirect signature covers the raw query exactly as sent, up to "&Signature=". If a URL
    ' carries no signature, IndexOf gives -1 and Substring throws, failing the test.
    Dim signedPart As String = raw.Substring(0, raw.IndexOf("&Signature="))
    Dim query = HttpUtility.ParseQueryString(raw)
    Assert.Equal("http://www.w3.org/2001/04/xmldsig-more#rsa-sha256", query("SigAlg"))
    Assert.True(CType(SPCert.PublicKey.Key, RSA).VerifyData(Encoding.UTF8.GetBytes(signedPart), Convert.FromBase64String(query("Signature")), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
    ' The redirect binding carries the message raw-deflated, then base64-encoded, so it is decoded
    ' and inflated with DeflateStream.
    Using inflater As New StreamReader(New DeflateStream(New MemoryStream(Convert.FromBase64String(query(field))), CompressionMode.Decompress))
      Dim doc As New XmlDocument()
      doc.LoadXml(inflater.ReadToEnd())
      Return doc.DocumentElement
    End Using
  End Function

  Private Shared Function Follow(web As Web, response As HttpResponseMessage) As String
    Assert.Equal(System.Net.HttpStatusCode.Found, response.StatusCode)
    ' The Location is followed on the same Web, so the cookies set by the response go with the
    ' request.
    Return Web.Text(web.Get(response.Headers.Location.PathAndQuery))
  End Function

  ''' <summary>SP-initiated sign-on: our AuthnRequest, then the IdP's Response (changed by alter after signing) posted to the assertion consumer.</summary>
  Private Shared Function SignOn(web As Web, org As Integer, Optional alter As Func(Of XmlDocument, XmlDocument) = Nothing) As HttpResponseMessage
    Dim form As String = Web.Text(web.Get("/samlsignon.aspx?OrgID=" & org))
    ' The Response answers the ID of the AuthnRequest posted in our own form, as a real IdP would.
    Dim response As XmlDocument = MakeResponse(org, Posted(form).GetAttribute("ID"))
    ' alter runs after MakeResponse has signed the document, so any change it makes either breaks
    ' the signature or replaces the document.
    If alter IsNot Nothing Then response = alter(response)
    Return web.Post("/" & org & "/saml-sso-post.ashx", "SAMLResponse", B64(response), "RelayState", Field(form, "RelayState"))
  End Function

  <Fact>
  Public Sub SignonPageSendsASignedAuthnRequestByPostOrRedirect()
    Dim form As String = Web.Text(New Web().Get("/samlsignon.aspx?OrgID=" & MakeOrg(1) & "&lang=fr"))
    ' With binding 1, the AuthnRequest goes in a form posted to the first IdP's sign-on URL.
    Assert.Contains("action=""" & SSOUrl & "1""", form)
    Dim request As XmlElement = Posted(form)
    Assert.Equal("AuthnRequest", request.LocalName)
    Assert.Equal(Web.BaseUrl & "/sp", request("Issuer", SAML).InnerText)
    Dim signed As New SignedXml(request)
    signed.LoadXml(CType(request.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
    ' The True argument checks the signature against SPCert alone, without building a certificate
    ' chain for the self-signed certificate.
    Assert.True(signed.CheckSignature(SPCert, True))
    ' Arguments given to the sign-on page, such as lang=fr, travel in the RelayState.
    Assert.Contains("lang=fr", Field(form, "RelayState"))

    Dim org As Integer = MakeOrg(2)
    Dim redirect As HttpResponseMessage = New Web().Get("/samlsignon.aspx?OrgID=" & org)
    ' With binding 2, the same request becomes a 302 whose query carries a deflated, signed
    ' SAMLRequest.
    Assert.StartsWith(SSOUrl & "1?SAMLRequest=", redirect.Headers.Location.ToString())
    Assert.Equal("AuthnRequest", Redirected(redirect.Headers.Location, "SAMLRequest").LocalName)
    ' With its sign-on service disabled, the user gets the sign-on page.
    Web.Sql("UPDATE samlendpoints SET Enabled=0 WHERE URL=@p0 AND EntityRowID IN (SELECT ID FROM samlentities WHERE InstID=@p1)", SSOUrl & "1", org)
    Assert.StartsWith("/human.aspx?", New Web().Get("/samlsignon.aspx?OrgID=" & org).Headers.Location.OriginalString)
  End Sub

  <Fact>
  Public Sub SeveralIdPsGetTheChooserAndTheChosenOneGetsTheRequest()
    Dim org As Integer = MakeOrg(1, 2)
    ' "%26" decodes to "&". The chooser carries x on as a hidden field and must HTML-encode it, as
    ' the next check shows.
    Dim chooser As String = Web.Text(New Web().Get("/samlsignon.aspx?OrgID=" & org & "&x=a%26b"))
    Assert.Contains("name=""x"" value=""a&amp;b""", chooser)
    Assert.Contains(">IdP1</button>", chooser)
    Assert.Contains(">IdP2</button>", chooser)
    ' Buttons follow the IdP order, so the second idpid match belongs to IdP2.
    Dim second As String = Regex.Matches(chooser, "name=""idpid"" value=""(\d+)""")(1).Groups(1).Value
    Assert.Contains("action=""" & SSOUrl & "2""", Web.Text(New Web().Get("/samlsignon.aspx?OrgID=" & org & "&idpid=" & second)))
  End Sub

  <Fact>
  Public Sub ASignedResponseSignsTheUserOn()
    Dim web As New Web()
    Dim org As Integer = MakeOrg(1)
    Dim page As String = Follow(web, SignOn(web, org))
    Assert.Contains("<span id=""loginname"">saml-" & org & "</span>", page)
    ' The usersessions row is keyed by the "<org>-saml" username that MakeOrg created.
    Assert.Equal(1L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE Username=@p0", org & "-saml")))
  End Sub

  ''' <summary>A Response whose signature fails, that is unsigned, or that comes from an unknown issuer, signs nobody on and shows the warning.</summary>
  <Theory>
  <InlineData("changed")>
  <InlineData("unsigned")>
  <InlineData("unknown issuer")>
  Public Sub ABadResponseIsRefusedWithTheWarning(fault As String)
    Dim web As New Web()
    Dim org As Integer = MakeOrg(1)
    Dim alter As Func(Of XmlDocument, XmlDocument) =
      Function(doc)
        Select Case fault
          ' Editing the NameID after signing makes the digest mismatch.
          Case "changed" : doc.GetElementsByTagName("NameID", SAML)(0).InnerText = "saml-1"
          Case "unsigned" : doc.DocumentElement.RemoveChild(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0))
          ' This case builds a new Response, validly signed with the IdP's key, for the same
          ' request but from an issuer the organisation does not have.
          Case Else : doc = MakeResponse(org, doc.DocumentElement.GetAttribute("InResponseTo"), "https://other.example.test/")
        End Select
        Return doc
      End Function
    Dim response As HttpResponseMessage = SignOn(web, org, alter)
    ' Every failure is a 302 back with transaction=signonfail, and the page it leads to shows the
    ' sign-on form with the warning.
    Assert.Contains("transaction=signonfail", response.Headers.Location.Query)
    Dim page As String = Follow(web, response)
    Assert.Contains("Single sign-on through your identity provider failed.", page)
    Assert.Contains("<form id=""signon""", page)
    ' Since each run makes a new organisation, no session row for it means the refused Response
    ' signed nobody on.
    Assert.Equal(0L, CLng(Web.Sql("SELECT COUNT(*) FROM usersessions WHERE InstID=@p0", org)))
  End Sub

  <Fact>
  Public Sub AnIdPLogoutRequestEndsTheSessionAndIsAnsweredSigned()
    Dim web As New Web()
    Dim org As Integer = MakeOrg(1)
    ' The user is signed on first, so the logout below has a session to end.
    Follow(web, SignOn(web, org))
    Dim request As XmlDocument = Sign(Message("LogoutRequest", Web.BaseUrl & "/" & org & "/saml-slo-post.ashx", IdPEntity, "",
                                              "<saml:NameID>saml-" & org & "</saml:NameID><samlp:SessionIndex>idx</samlp:SessionIndex>"))
    ' The request is posted from a fresh Web with no cookies, so the session is found from the
    ' request's contents, not from the caller.
    Dim answer As HttpResponseMessage = New Web().Post("/" & org & "/saml-slo-post.ashx", "SAMLRequest", B64(request), "RelayState", "r1")
    ' The answer goes out by HTTP-Redirect to SLOUrl, the binding-2 endpoint, and not by the
    ' binding-4 one listed first.
    Assert.StartsWith(SLOUrl & "?SAMLResponse=", answer.Headers.Location.ToString())
    Dim response As XmlElement = Redirected(answer.Headers.Location, "SAMLResponse")
    Assert.Equal("LogoutResponse", response.LocalName)
    Assert.Equal(request.DocumentElement.GetAttribute("ID"), response.GetAttribute("InResponseTo"))
    Assert.Equal(Success, CType(response.GetElementsByTagName("StatusCode", SAMLP)(0), XmlElement).GetAttribute("Value"))
    ' The original client's session has ended, so human.aspx offers the sign-on form again.
    Assert.Contains("<form id=""signon""", Web.Text(web.Get("/human.aspx")))
  End Sub

  <Fact>
  Public Sub AnEncryptedIDWeCannotDecryptIsAnsweredWithWhy()
    Dim org As Integer = MakeOrg(1)
    Dim request As XmlDocument = Sign(Message("LogoutRequest", Web.BaseUrl & "/" & org & "/saml-slo-post.ashx", IdPEntity, "",
                                              "<saml:EncryptedID><xenc:EncryptedData xmlns:xenc=""http://www.w3.org/2001/04/xmlenc#""/></saml:EncryptedID>"))
    Dim answer As HttpResponseMessage = New Web().Post("/" & org & "/saml-slo-post.ashx", "SAMLRequest", B64(request))
    Dim response As XmlElement = Redirected(answer.Headers.Location, "SAMLResponse")
    ' The failure is sent back to the IdP as the StatusMessage of a signed LogoutResponse.
    Assert.Equal("Unable to decrypt encrypted SAML logout request Name ID: No encryption certificate found in Service Provider configuration",
                 response.GetElementsByTagName("StatusMessage", SAMLP)(0).InnerText)
    ' An issuer we do not know is named on the page, as text.
    Dim unknown As XmlDocument = Message("LogoutRequest", Web.BaseUrl & "/" & org & "/saml-slo-post.ashx", "x", "", "<saml:NameID>n</saml:NameID>")
    ' Setting InnerText makes "<b>x</b>" text that is escaped when serialised, so the service
    ' receives markup as the issuer's name.
    unknown.DocumentElement("Issuer", SAML).InnerText = "<b>x</b>"
    ' The page ends with the name HTML-encoded inside single quotes written as &#39;, so it is
    ' shown as text.
    Assert.EndsWith("entity ID &#39;&lt;b&gt;x&lt;/b&gt;&#39;", Web.Text(New Web().Post("/" & org & "/saml-slo-post.ashx", "SAMLRequest", B64(unknown))))
  End Sub

  ''' <summary>A reusable handler on the SAML handlers' base, showing the organisation ID it read from the path.</summary>
  Private Class OrgHandler
    Inherits ValvoVex.DMZ.WebApp.OrgUrlHttpHandler
    Public Overrides ReadOnly Property IsReusable As Boolean
      Get
        ' Being reusable lets one instance handle both requests below. The test can then see that
        ' UrlOrgID is read again for each request rather than kept.
        Return True
      End Get
    End Property
    Public ReadOnly Property OrgID As String
      Get
        ' UrlOrgID exposes what the base handler read from the request path.
        Return UrlOrgID
      End Get
    End Property
  End Class

  <Fact>
  Public Sub TheHandlersReadTheOrganisationUnderTheApplicationsPathForEachRequest()
    ' The handler's base needs the web root set before it processes a request.
    Environment.SetEnvironmentVariable("DMZ_WebRoot", Path.Combine(Web.Root, "src"))
    Dim handler As New OrgHandler()
    ' Under application path "/web", the segment after it ("12") is taken as the organisation ID.
    handler.ProcessRequest(New HttpContext(New MachineTests.Request("", "127.0.0.1", "/web/12/saml-slo-post.ashx", "/web")))
    Assert.Equal("12", handler.OrgID)
    handler.ProcessRequest(New HttpContext(New MachineTests.Request("", "127.0.0.1", "/web/saml-slo-post.ashx", "/web")))
    ' With no segment between the application path and the handler, the ID is empty, and nothing
    ' from the first request is left over.
    Assert.Equal("", handler.OrgID)
  End Sub

  <Fact>
  Public Sub SignOffSendsALogoutRequestAndTheIdPsAnswerShowsTheStatus()
    Dim web As New Web()
    Dim org As Integer = MakeOrg(1)
    Follow(web, SignOn(web, org))
    ' Signing off a SAML session sends a LogoutRequest to the IdP, by HTTP-Redirect and signed
    ' like the others.
    Dim signoff As HttpResponseMessage = web.Get("/human.aspx?Transaction=signoff")
    Dim request As XmlElement = Redirected(signoff.Headers.Location, "SAMLRequest")
    Assert.Equal("LogoutRequest", request.LocalName)
    Assert.Equal("saml-" & org, request("NameID", SAML).InnerText)
    ' The request names the user and the session index from the earlier assertion.
    Assert.Equal("idx", request("SessionIndex", SAMLP).InnerText)
    Dim response As XmlDocument = Sign(Message("LogoutResponse", Web.BaseUrl & "/" & org & "/saml-slo-post.ashx", IdPEntity,
                                               "InResponseTo=""" & request.GetAttribute("ID") & """", StatusXml(Success)))
    ' The RelayState from the sign-off redirect must come back with the IdP's answer.
    Dim relay As String = HttpUtility.ParseQueryString(signoff.Headers.Location.Query)("RelayState")
    ' The signed success answer is posted on the original Web. Following it shows the signed-off
    ' message and the sign-on form.
    Dim page As String = Follow(web, web.Post("/" & org & "/saml-slo-post.ashx", "SAMLResponse", B64(response), "RelayState", relay))
    Assert.Contains("You have been signed off from your identity provider.", page)
    Assert.Contains("<form id=""signon""", page)
  End Sub

End Class
