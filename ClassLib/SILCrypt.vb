Imports System.Security.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The cryptographic helpers (objCrypt).</summary>
  Partial Public Class SILCrypt

    ''' <summary>
    ''' Shared by all instances; MakeRandomInt locks it for each read.
    ''' </summary>
    Private Shared ReadOnly m_rng As New RNGCryptoServiceProvider()

    ''' <summary>lower(hex(SHA-256(UTF-8 of salt and password))), as users.Password keeps it.</summary>
    Public Shared Function HashPassword(salt As String, password As String) As String
      Return DMZHashOfString(salt & password)
    End Function

    Public Function CheckPassword(salt As String, password As String, storedHash As String) As Boolean
      ' A missing stored hash or a Nothing password fails before any hashing.
      If String.IsNullOrEmpty(storedHash) OrElse password Is Nothing Then Return False
      ' The ignore-case compare also accepts a stored hash kept in upper-case hex.
      Return String.Equals(HashPassword(salt, password), storedHash, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A random integer from 0 up to, not including, maxValue.</summary>
    Public Function MakeRandomInt(maxValue As Integer) As Integer
      Dim bytes(3) As Byte
      SyncLock m_rng
        m_rng.GetBytes(bytes)
      End SyncLock
      ' Four random bytes are read as an unsigned number and taken modulo maxValue: 1000 with
      ' maxValue 7 gives 6. A maxValue of 0 or less acts as 1, giving 0.
      Return CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(Math.Max(maxValue, 1)))
    End Function

  End Class

  Partial Public Class SILGlobals

    Private m_objCrypt As SILCrypt

    Public ReadOnly Property objCrypt As SILCrypt
      Get
        ' Made on first use and kept for this SILGlobals.
        If m_objCrypt Is Nothing Then m_objCrypt = New SILCrypt()
        Return m_objCrypt
      End Get
    End Property

  End Class

End Namespace
