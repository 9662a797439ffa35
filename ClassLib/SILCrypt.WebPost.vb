Imports System.Security.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The hashing helper (objCrypt).</summary>
  Partial Public Class SILCrypt

    ''' <summary>Hex SHA-256 of the text's UTF-8 bytes.</summary>
    Public Shared Function DMZHashOfString(text As String) As String
      Using sha As SHA256 = SHA256.Create()
        Return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(text, "")))).Replace("-", "").ToLower()
      End Using
    End Function

  End Class

  ''' <summary>The network helper (objSNIUtil).</summary>
  Partial Public Class SNIUtil

    ''' <summary>The host name the address resolves back to, or Nothing.</summary>
    Public Function ReverseIPLookup(ip As String) As String
      Try
        Return System.Net.Dns.GetHostEntry(System.Net.IPAddress.Parse(ip)).HostName
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

  End Class

End Namespace
