Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>A stored file (a row of the files table).</summary>
  Partial Public Class SILFile

    ''' <summary>
    ''' RepopGivenFile fills these public fields from the row; until then they keep the defaults
    ''' shown here.
    ''' </summary>
    Public ID As Integer
    Public InstID As Integer
    Public FolderID As Integer
    Public OriginalFilename As String = ""
    Public FileSize As Long
    Public Thumbnail As String = "0"
    Public MiscBitField As Integer
    Public UploadUsername As String = ""

    ''' <summary>Loads the file; False when there is no such (complete, undeleted) file.</summary>
    Public Function RepopGivenFile(globs As SILGlobals, fileID As String) As Boolean
      ' A non-numeric ID is refused before querying; CLng below then turns the text into the @p0
      ' parameter.
      If Not IsNumeric(fileID) Then Return False
      ' Only undeleted rows with UploadComplete=1 count, so a deleted or partly uploaded file
      ' reads as absent.
      Dim rows As DataTable = globs.objWrap.Query("SELECT ID, InstID, FolderID, OriginalFilename, FileSize, Thumbnail, MiscBitField, UploadUsername FROM files WHERE ID=@p0 AND Deleted=0 AND UploadComplete=1", CLng(fileID))
      If rows.Rows.Count = 0 Then Return False
      Dim row As DataRow = rows.Rows(0)
      ID = CInt(row("ID"))
      InstID = CInt(row("InstID"))
      FolderID = CInt(row("FolderID"))
      OriginalFilename = CStr(row("OriginalFilename"))
      FileSize = CLng(row("FileSize"))
      ' Thumbnail alone goes through MakeNonNull, so a NULL there becomes "0".
      Thumbnail = SILDBWrap.MakeNonNull(row("Thumbnail"), "0")
      MiscBitField = CInt(row("MiscBitField"))
      UploadUsername = CStr(row("UploadUsername"))
      Return True
    End Function

    ''' <summary>The file with this ID, or Nothing.</summary>
    Public Shared Function FromID(globs As SILGlobals, fileID As String) As SILFile
      Dim file As New SILFile()
      ' Callers get Nothing instead of an object left with its default fields.
      If Not file.RepopGivenFile(globs, fileID) Then Return Nothing
      Return file
    End Function

  End Class

End Namespace
