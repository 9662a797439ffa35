Imports System.Security.Cryptography

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The cryptographic helpers (objCrypt).</summary>
  Public Class SILCrypt

    Private Shared ReadOnly m_rng As New RNGCryptoServiceProvider()

    ''' <summary>A random integer from 0 up to, not including, maxValue.</summary>
    Public Function MakeRandomInt(maxValue As Integer) As Integer
      Dim bytes(3) As Byte
      SyncLock m_rng
        m_rng.GetBytes(bytes)
      End SyncLock
      Return CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(Math.Max(maxValue, 1)))
    End Function

  End Class

  Partial Public Class SILGlobals

    Private m_objCrypt As SILCrypt

    Public ReadOnly Property objCrypt As SILCrypt
      Get
        If m_objCrypt Is Nothing Then m_objCrypt = New SILCrypt()
        Return m_objCrypt
      End Get
    End Property

  End Class

End Namespace
