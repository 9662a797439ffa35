Imports ValvoVex.DMZ.Application.Contracts.FileSystem

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILGlobals

    Private m_fileSystemFactory As FileSystemFactory

    ''' <summary>Makes the file-system objects of the (encrypted) file store.</summary>
    Public ReadOnly Property FileSystemFactory As FileSystemFactory
      Get
        ' Created on the first call and then reused by every later call on this SILGlobals, so one
        ' globals object holds one factory.
        If m_fileSystemFactory Is Nothing Then m_fileSystemFactory = New FileSystemFactory()
        Return m_fileSystemFactory
      End Get
    End Property

  End Class

End Namespace
