' STAND-IN for the product's back-end engine: its folder engine (SILEngine.folderEngine), on the
' folders and folderperms tables.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_folderEngine As FolderEngine
    Public ReadOnly Property folderEngine As FolderEngine
      Get
        If m_folderEngine Is Nothing Then m_folderEngine = New FolderEngine(Me, siGlobs)
        Return m_folderEngine
      End Get
    End Property
  End Class

  Partial Public Class FolderEngine

    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    ''' <summary>The folder that does the work for a folder: here every folder is its own.</summary>
    Public Function FolderGetFunctional(folder As SILFolder) As SILFolder
      Return folder
    End Function

  End Class

End Namespace
