Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>One row to insert into a table: its columns and values, sent as parameters.</summary>
  Public Class DMLRecord

    Private ReadOnly m_globals As SILGlobals
    Private ReadOnly m_table As String
    Private ReadOnly m_columns As New List(Of String)
    Private ReadOnly m_values As New List(Of Object)

    Public Sub New(globals As SILGlobals, table As String)
      m_globals = globals
      m_table = table
    End Sub

    ''' <summary>Adds a column; a value of Nothing is written as NULL when nullIfEmpty, else as "".</summary>
    Public Sub AddColumn(name As String, value As Object, Optional nullIfEmpty As Boolean = False)
      If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then value = If(nullIfEmpty, Nothing, "")
      m_columns.Add(name)
      m_values.Add(value)
    End Sub

    Public Sub DoInsert()
      Dim names As String = String.Join(", ", m_columns.Select(Function(c) "`" & c.Replace("`", "") & "`"))
      Dim params As String = String.Join(", ", Enumerable.Range(0, m_columns.Count).Select(Function(i) "@p" & i))
      m_globals.objWrap.Execute("INSERT INTO `" & m_table.Replace("`", "") & "` (" & names & ") VALUES (" & params & ")", m_values.ToArray())
    End Sub

  End Class

End Namespace
