Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILGlobals

    Private m_objSNIUtil As SNIUtil

    Public ReadOnly Property objSNIUtil As SNIUtil
      Get
        If m_objSNIUtil Is Nothing Then m_objSNIUtil = New SNIUtil()
        Return m_objSNIUtil
      End Get
    End Property

    Private m_objSNIEncryption As Object

    ''' <summary>The string-encryption object (SNIENCRYPTIONLib.ISNIEncryptionAPI).</summary>
    Public ReadOnly Property objSNIEncryption As Object
      Get
        If m_objSNIEncryption Is Nothing Then m_objSNIEncryption = New SNIENCRYPTIONLib.SNIEncryptionAPI()
        Return m_objSNIEncryption
      End Get
    End Property

    ''' <summary>This server's node number in a set of servers; "0" when it stands alone.</summary>
    Public ResiliencyNode As String = SystemSettings.GetSetting("ResiliencyNode", "0")

    ''' <summary>
    ''' The installation's own secret (64 hex digits), made at random on first use and kept in
    ''' org0.hash under the data folder.
    ''' </summary>
    Public Function GetOrg0Hash() As String
      Dim file As String = IO.Path.Combine(SystemSettings.FilesBaseDir, "org0.hash")
      SyncLock GetType(SILGlobals)
        If Not IO.File.Exists(file) Then
          Dim bytes(31) As Byte
          Using rng As New Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
          End Using
          IO.Directory.CreateDirectory(SystemSettings.FilesBaseDir)
          IO.File.WriteAllText(file, BitConverter.ToString(bytes).Replace("-", "").ToLower())
        End If
        Return IO.File.ReadAllText(file).Trim()
      End SyncLock
    End Function

  End Class

End Namespace
