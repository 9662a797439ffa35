Imports System.IO
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.Application.Contracts.FileSystem

  ''' <summary>Where a stored file lives in the file store: a folder (relative) and a file name.</summary>
  Public Class DataFilePath

    Public ReadOnly Property Folder As String
    Public ReadOnly Property FileName As String

    Public Sub New(folder As String, fileName As String)
      Me.Folder = folder
      Me.FileName = fileName
    End Sub

    ''' <summary>A file of a folder of an organisation: the store keeps it under InstID/FolderID/.</summary>
    Public Sub New(instID As Integer, folderID As Integer, fileName As String)
      Me.New(instID & "/" & folderID, fileName)
    End Sub

  End Class

  ''' <summary>The file store the stored (encrypted) files are read from and written to.</summary>
  Partial Public Interface IFileSystem
    Function OpenRead(path As DataFilePath) As Stream
    Function Create(path As DataFilePath) As Stream
    Function Exists(path As DataFilePath) As Boolean
    Sub Delete(path As DataFilePath)
  End Interface

  ''' <summary>Makes the file-system object for the store under the data folder.</summary>
  Public Class FileSystemFactory
    Public Function Create() As IFileSystem
      Return New LocalFileSystem(Path.Combine(SystemSettings.FilesBaseDir, "files"))
    End Function
  End Class

  ''' <summary>The store as plain folders on the local disk.</summary>
  Partial Public Class LocalFileSystem
    Implements IFileSystem

    Private ReadOnly m_root As String

    Public Sub New(root As String)
      m_root = root
    End Sub

    Public Function FullPath(dfp As DataFilePath) As String
      Return Path.Combine(m_root, dfp.Folder, dfp.FileName)
    End Function

    Public Function OpenRead(dfp As DataFilePath) As Stream Implements IFileSystem.OpenRead
      Return New FileStream(FullPath(dfp), FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    Public Function Create(dfp As DataFilePath) As Stream Implements IFileSystem.Create
      Dim file As String = FullPath(dfp)
      Directory.CreateDirectory(Path.GetDirectoryName(file))
      Return New FileStream(file, FileMode.Create, FileAccess.Write, FileShare.None)
    End Function

    Public Function Exists(dfp As DataFilePath) As Boolean Implements IFileSystem.Exists
      Return IO.File.Exists(FullPath(dfp))
    End Function

    Public Sub Delete(dfp As DataFilePath) Implements IFileSystem.Delete
      If Exists(dfp) Then IO.File.Delete(FullPath(dfp))
    End Sub

  End Class

End Namespace
