Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The folder kinds and links machine.aspx's transactions test.</summary>
  Partial Public Class SILFolder

    Public Const TypeDistribution As Integer = 4
    Public Const TypeWebpost As Integer = 19
    Public Const TypeAS2Partner As Integer = 28
    Public Const TypeAS2Root As Integer = 128
    Public Const TypeMailbox As Integer = 50

    ''' <summary>The folder a virtual folder stands for (0: not virtual).</summary>
    Public LinkID As Integer
    ''' <summary>1 for the mailboxes every user has (Inbox, Sent, Drafts, Templates, Trash).</summary>
    Public SystemType As Integer

    ''' <summary>Proves that a client knows the folder's path: 16 hex digits of its SHA-1.</summary>
    Public ReadOnly Property PathHash As String
      Get
        Using sha As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
          Dim digest As Byte() = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(LCase(Path)))
          Return BitConverter.ToString(digest, 0, 8).Replace("-", "").ToLower()
        End Using
      End Get
    End Property

    Public Function IsDistrib() As Boolean
      Return FolderType = TypeDistribution
    End Function

    Public Function IsWebpost() As Boolean
      Return FolderType = TypeWebpost OrElse FolderType = TypeAS2Partner
    End Function

    Public Function IsVirtual() As Boolean
      Return LinkID > 0
    End Function

    Public ReadOnly Property IsMailbox As Boolean
      Get
        Return FolderType = TypeMailbox
      End Get
    End Property

  End Class

End Namespace
