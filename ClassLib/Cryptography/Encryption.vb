Imports System.IO
Imports System.Security.Cryptography
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Cryptography.Contracts

Namespace ValvoVex.DMZ.Cryptography.Contracts

  ''' <summary>A stored file opened through Encryption: plain bytes in or out, cipher text on disk.</summary>
  Public Class EncryptedStream
    Inherits Stream

    Private ReadOnly m_inner As CryptoStream
    Private ReadOnly m_writing As Boolean

    Public Sub New(inner As CryptoStream, writing As Boolean)
      m_inner = inner
      m_writing = writing
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
      Get
        Return Not m_writing
      End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
      Get
        Return m_writing
      End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
      Get
        Throw New NotSupportedException()
      End Get
    End Property

    Public Overrides Property Position As Long
      Get
        Throw New NotSupportedException()
      End Get
      Set(value As Long)
        Throw New NotSupportedException()
      End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
      Return m_inner.Read(buffer, offset, count)
    End Function

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
      m_inner.Write(buffer, offset, count)
    End Sub

    Public Overrides Sub Flush()
      m_inner.Flush()
    End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
      Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(value As Long)
      Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
      ' Disposing the CryptoStream writes the final block and closes the file under it.
      If disposing Then m_inner.Dispose()
      MyBase.Dispose(disposing)
    End Sub

  End Class

End Namespace

Namespace ValvoVex.DMZ.Core.Cryptography

  ''' <summary>
  ''' The encryption of stored files: AES-256-CBC with a fresh IV per file, written before the
  ''' cipher text. The key is the FileEncryptionKey setting (base64 of 32 bytes) or, without one, a
  ''' random key made on first use and kept under the data folder (keys/files.key).
  ''' </summary>
  Public Class Encryption

    Private Shared m_key As Byte()
    Private Shared ReadOnly m_lock As New Object()

    Private Shared ReadOnly Property FileKey As Byte()
      Get
        SyncLock m_lock
          If m_key Is Nothing Then m_key = LoadKey()
          Return m_key
        End SyncLock
      End Get
    End Property

    Private Shared Function LoadKey() As Byte()
      Dim setting As String = SystemSettings.GetSetting("FileEncryptionKey", "")
      If setting <> "" Then Return Convert.FromBase64String(setting)
      Dim keyFile As String = Path.Combine(SystemSettings.FilesBaseDir, "keys", "files.key")
      If Not File.Exists(keyFile) Then
        Directory.CreateDirectory(Path.GetDirectoryName(keyFile))
        Dim key(31) As Byte
        Using rng As New RNGCryptoServiceProvider()
          rng.GetBytes(key)
        End Using
        Try
          Using fs As New FileStream(keyFile, FileMode.CreateNew, FileAccess.Write)
            fs.Write(key, 0, key.Length)
          End Using
          Return key
        Catch ex As IOException
          ' Another process made it first: use that one.
        End Try
      End If
      Return File.ReadAllBytes(keyFile)
    End Function

    Private Shared Function MakeAes() As Aes
      Dim aes As Aes = Aes.Create()
      aes.KeySize = 256
      aes.Mode = CipherMode.CBC
      aes.Padding = PaddingMode.PKCS7
      aes.Key = FileKey
      Return aes
    End Function

    ''' <summary>Opens a new stored file: what is written to the stream is kept encrypted.</summary>
    Public Shared Function OpenFileForEncryption(dfp As DataFilePath, fileSystem As IFileSystem) As EncryptedStream
      Dim aes As Aes = MakeAes()
      aes.GenerateIV()
      Dim target As Stream = fileSystem.Create(dfp)
      target.Write(aes.IV, 0, aes.IV.Length)
      Return New EncryptedStream(New CryptoStream(target, aes.CreateEncryptor(), CryptoStreamMode.Write), True)
    End Function

    ''' <summary>Opens a stored file for reading its plain content.</summary>
    Public Shared Function OpenFileForDecryption(dfp As DataFilePath, fileSystem As IFileSystem) As EncryptedStream
      Dim aes As Aes = MakeAes()
      Dim source As Stream = fileSystem.OpenRead(dfp)
      Dim iv(15) As Byte
      Dim got As Integer = 0
      While got < iv.Length
        Dim n As Integer = source.Read(iv, got, iv.Length - got)
        If n = 0 Then
          source.Dispose()
          Throw New CryptographicException("The stored file is damaged: " & dfp.Folder & "/" & dfp.FileName)
        End If
        got += n
      End While
      aes.IV = iv
      Return New EncryptedStream(New CryptoStream(source, aes.CreateDecryptor(), CryptoStreamMode.Read), False)
    End Function

  End Class

End Namespace
