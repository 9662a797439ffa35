' STAND-IN for the product's user sub-engine (objEngine.userEngine): the client certificate that
' ViewFile.aspx's usercreateclientcertreally makes for a user (key pair, certificate and PKCS#12
' by the BouncyCastle package), registered in certinfo so that the user can sign on with it.
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class UserEngine

    ''' <summary>
    ''' Makes a client certificate (two years) for the user (the current one when empty; another
    ''' user of the organisation for its administrators) and gives it with its private key as
    ''' PKCS#12 (.PFX) bytes protected by the password.
    ''' </summary>
    Public Function UserCertCreate(username As String, firstName As String, lastName As String, email As String, organization As String, unit As String, state As String, country As String, password As String, ByRef bytes As Byte(), bufferSize As Integer) As Boolean
      Parent.ClearError()
      Dim me_ As SILUser = siGlobs.objUser
      If username = "" Then username = me_.Username
      Dim owner As DataRow = Nothing
      Dim rows As DataTable = Wrap.Query("SELECT Username, InstID, Email FROM users WHERE Username=@p0", username)
      If rows.Rows.Count > 0 Then owner = rows.Rows(0)
      If owner Is Nothing OrElse (Not String.Equals(username, me_.Username, StringComparison.OrdinalIgnoreCase) AndAlso Not (me_.Permission >= 30 AndAlso CInt(owner("InstID")) = me_.InstID)) Then
        Parent.ErrorCode = 2020
        Parent.ErrorDescription = "You may not create a certificate for this user."
        Return False
      End If
      If email = "" Then email = CStr(owner("Email"))

      Dim random As New SecureRandom()
      Dim keyGen As New RsaKeyPairGenerator()
      keyGen.Init(New KeyGenerationParameters(random, 2048))
      Dim keys As AsymmetricCipherKeyPair = keyGen.GenerateKeyPair()

      Dim oids As New List(Of DerObjectIdentifier)
      Dim values As New List(Of String)
      For Each part As Tuple(Of DerObjectIdentifier, String) In {Tuple.Create(X509Name.C, country), Tuple.Create(X509Name.ST, state), Tuple.Create(X509Name.O, organization),
                                                                Tuple.Create(X509Name.OU, unit), Tuple.Create(X509Name.CN, Trim(firstName & " " & lastName)), Tuple.Create(X509Name.EmailAddress, email)}
        If Trim(part.Item2) <> "" Then
          oids.Add(part.Item1)
          values.Add(Trim(part.Item2))
        End If
      Next
      If values.Count = 0 Then
        oids.Add(X509Name.CN)
        values.Add(username)
      End If
      Dim subject As New X509Name(oids, values)

      Dim gen As New X509V3CertificateGenerator()
      gen.SetSerialNumber(BigInteger.ProbablePrime(120, random))
      gen.SetIssuerDN(subject)
      gen.SetSubjectDN(subject)
      gen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
      gen.SetNotAfter(DateTime.UtcNow.AddYears(2))
      gen.SetPublicKey(keys.Public)
      gen.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.id_kp_clientAuth))
      Dim cert As X509Certificate = gen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keys.Private, random))

      Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
      store.SetKeyEntry(username, New AsymmetricKeyEntry(keys.Private), {New X509CertificateEntry(cert)})
      Using pfx As New System.IO.MemoryStream()
        store.Save(pfx, If(password, "").ToCharArray(), random)
        bytes = pfx.ToArray()
      End Using

      Dim hash As String
      Using sha1 As New Security.Cryptography.SHA1Managed()
        hash = BitConverter.ToString(sha1.ComputeHash(cert.GetEncoded())).Replace("-", "")
      End Using
      Wrap.Execute("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, Timestamp, CertData) VALUES (@p0, @p1, @p2, '1', '1', NOW(), @p3)",
                   Guid.NewGuid().ToString("N"), username, CInt(owner("InstID")), hash)
      Return True
    End Function

  End Class

End Namespace
