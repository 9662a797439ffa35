Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The helpers of the administrators' pages (testsettings, graphs, reports).</summary>
  Partial Public Class SILUtility

    ''' <summary>Which macros ProcessMacros expands: [name] macros filled from the given values.</summary>
    <Flags>
    Public Enum ProcessMacros_UseMask
      USEMASK_fLITERAL = 1
      USEMASK_fALL = -1
    End Enum

    Public Function RemoveQuotes(text As String) As String
      Return If(text, "").Replace("""", "").Replace("'", "")
    End Function

    ''' <summary>A number with thousands separators: 1234567 gives "1,234,567".</summary>
    Public Function CommaNotateNumber(number As Long) As String
      Return number.ToString("#,##0", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The names of the [name] macros in a template, lower case, each once.</summary>
    Public Function GetMacroList(template As String) As ArrayList
      Dim names As New ArrayList()
      For Each m As Match In Regex.Matches(If(template, ""), "\[([^\[\]]+)\]")
        Dim name As String = m.Groups(1).Value.ToLower()
        If Not names.Contains(name) Then names.Add(name)
      Next
      Return names
    End Function

    ''' <summary>
    ''' Fills the template's [name] macros from the values (looked up by lower-case name); a macro
    ''' with no value is left in place when keepUnknown is set, else it becomes "".
    ''' </summary>
    Public Function ProcessMacros(template As String, values As Hashtable, mask As ProcessMacros_UseMask, keepUnknown As Boolean) As String
      If (mask And ProcessMacros_UseMask.USEMASK_fLITERAL) = 0 Then Return template
      Return Regex.Replace(If(template, ""), "\[([^\[\]]+)\]",
        Function(m As Match)
          Dim key As String = m.Groups(1).Value.ToLower()
          If values IsNot Nothing AndAlso values.ContainsKey(key) Then Return CStr(values(key))
          Return If(keepUnknown, m.Value, "")
        End Function)
    End Function

    ''' <summary>
    ''' Decrypts a field that the database holds encrypted with its organisation's key
    ''' (institutions.DBFieldKey), as MariaDB's TO_BASE64(AES_ENCRYPT(text, key)) writes it.
    ''' Empty stays empty; a value that does not decrypt gives "".
    ''' </summary>
    Public Function DBFieldDecryptByOrg(value As String, instID As Integer, Optional wrap As SILDBWrap = Nothing) As String
      If String.IsNullOrEmpty(value) Then Return ""
      Dim ownWrap As Boolean = wrap Is Nothing
      If ownWrap Then wrap = New SILDBWrap(Nothing)
      Try
        Dim orgKey As String = CStr(wrap.Scalar("SELECT DBFieldKey FROM institutions WHERE ID=@p0", instID))
        ' MariaDB folds the key into 16 bytes by XOR and encrypts with AES-128-ECB and PKCS7 padding.
        Dim key(15) As Byte
        Dim keyBytes As Byte() = Text.Encoding.UTF8.GetBytes(If(orgKey, ""))
        For i As Integer = 0 To keyBytes.Length - 1
          key(i Mod 16) = key(i Mod 16) Xor keyBytes(i)
        Next
        Using aes As Aes = Aes.Create()
          aes.Mode = CipherMode.ECB
          aes.Padding = PaddingMode.PKCS7
          aes.Key = key
          Dim cipher As Byte() = Convert.FromBase64String(value)
          Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
        End Using
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
        Return ""
      Finally
        If ownWrap Then wrap.Dispose()
      End Try
    End Function

  End Class

End Namespace
