' Wraps a DataTable as a cursor over its rows. A position index starts at 0, and the Move methods
' change it without bounds checks. EOF and BOF report when the position has left the rows or there
' are none. Item reads the named column of the current row through Field.
Namespace ValvoVex.DMZ.Core

  ''' <summary>A read-only, navigable result set in the manner of an ADO recordset.</summary>
  Public Class ADORecordset

    Public Class Field
      Private ReadOnly m_value As Object
      Public Sub New(value As Object)
        ' DBNull becomes Nothing, so callers test Value Is Nothing.
        m_value = If(TypeOf value Is DBNull, Nothing, value)
      End Sub
      Public ReadOnly Property Value As Object
        Get
          Return m_value
        End Get
      End Property
    End Class

    Private ReadOnly m_table As DataTable
    Private m_position As Integer

    Public Sub New(table As DataTable)
      m_table = table
    End Sub

    Default Public ReadOnly Property Item(fieldName As String) As Field
      Get
        Return New Field(m_table.Rows(m_position)(fieldName))
      End Get
    End Property

    Public ReadOnly Property Table As DataTable
      Get
        Return m_table
      End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
      Get
        Return m_table.Rows.Count
      End Get
    End Property

    Public ReadOnly Property EOF As Boolean
      Get
        ' Example: with 3 rows, three MoveNext calls leave the position at 3, so EOF is True.
        Return m_position >= m_table.Rows.Count OrElse m_table.Rows.Count = 0
      End Get
    End Property

    Public ReadOnly Property BOF As Boolean
      Get
        Return m_position < 0 OrElse m_table.Rows.Count = 0
      End Get
    End Property

    Public Sub MoveFirst()
      m_position = 0
    End Sub

    Public Sub MoveNext()
      m_position += 1
    End Sub

    Public Sub MovePrevious()
      m_position -= 1
    End Sub

    Public Sub MoveLast()
      m_position = m_table.Rows.Count - 1
    End Sub

    ''' <summary>Lets the rows go; the recordset is at its end afterwards.</summary>
    Public Sub CleanUp()
      ' With Rows.Count at 0, EOF and BOF both answer True whatever the position.
      m_table.Rows.Clear()
    End Sub

  End Class

End Namespace
