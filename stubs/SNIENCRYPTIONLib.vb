' STAND-IN for the COM string-encryption library SNIENCRYPTIONLib (its ISNIEncryptionAPI), which
' no registry serves. Strings are encrypted with AES-256-CBC under a key made from the key text's
' SHA-256, with a random IV before the cipher; the cipher goes back and forth as one character
' per byte (iso-8859-1), as its callers handle it.
Imports System.Security.Cryptography

Namespace SNIENCRYPTIONLib

  Public Interface ISNIEncryptionAPI
    Function EncryptString(plainText As String, key As String) As String
    Function DecryptString(cipherText As String, key As String) As String
  End Interface

  <Runtime.InteropServices.ProgId("SNIEncryption.SNIEncryptionAPI")>
  Public Class SNIEncryptionAPI
    Implements ISNIEncryptionAPI

    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

    Private Shared Function MakeAes(key As String) As Aes
      Dim aes As Aes = Aes.Create()
      Using sha As SHA256 = SHA256.Create()
        aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(key, "")))
      End Using
      Return aes
    End Function

    Public Function EncryptString(plainText As String, key As String) As String Implements ISNIEncryptionAPI.EncryptString
      Using aes As Aes = MakeAes(key)
        aes.GenerateIV()
        Dim plain As Byte() = Text.Encoding.UTF8.GetBytes(If(plainText, ""))
        Using enc As ICryptoTransform = aes.CreateEncryptor()
          Dim cipher As Byte() = enc.TransformFinalBlock(plain, 0, plain.Length)
          Return Latin1.GetString(aes.IV) & Latin1.GetString(cipher)
        End Using
      End Using
    End Function

    Public Function DecryptString(cipherText As String, key As String) As String Implements ISNIEncryptionAPI.DecryptString
      Dim data As Byte() = Latin1.GetBytes(If(cipherText, ""))
      Using aes As Aes = MakeAes(key)
        aes.IV = data.Take(16).ToArray()
        Using dec As ICryptoTransform = aes.CreateDecryptor()
          Return Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
        End Using
      End Using
    End Function

  End Class

End Namespace
