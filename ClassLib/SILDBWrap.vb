Imports MySqlConnector
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The database wrapper (objWrap) over MariaDB. The given SQL runs as it is written; new SQL
  ''' passes its values as parameters named @p0, @p1, ... through Query, Execute and Insert.
  ''' </summary>
  Public Class SILDBWrap
    Implements IDisposable

    Private m_conn As MySqlConnection
    Private ReadOnly m_debug As SILDebug

    Public Sub New(debug As SILDebug)
      m_debug = debug
    End Sub

    Public ReadOnly Property Connection As MySqlConnection
      Get
        If m_conn Is Nothing Then
          m_conn = New MySqlConnection(SystemSettings.ConnectionString)
          m_conn.Open()
        End If
        Return m_conn
      End Get
    End Property

    Private Function MakeCommand(sql As String, args As Object()) As MySqlCommand
      Dim cmd As New MySqlCommand(sql, Connection)
      For i As Integer = 0 To args.Length - 1
        cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
      Next
      If m_debug IsNot Nothing Then m_debug.Log(60, "SQL: " & sql)
      Return cmd
    End Function

    ''' <summary>Runs a query with parameters and returns its rows.</summary>
    Public Function Query(sql As String, ParamArray args As Object()) As DataTable
      Dim table As New DataTable()
      Using cmd As MySqlCommand = MakeCommand(sql, args), adapter As New MySqlDataAdapter(cmd)
        adapter.Fill(table)
      End Using
      Return table
    End Function

    ''' <summary>Runs a statement with parameters and returns the number of rows it touched.</summary>
    Public Function Execute(sql As String, ParamArray args As Object()) As Integer
      Using cmd As MySqlCommand = MakeCommand(sql, args)
        Return cmd.ExecuteNonQuery()
      End Using
    End Function

    ''' <summary>Runs an INSERT with parameters and returns the new row's ID.</summary>
    Public Function Insert(sql As String, ParamArray args As Object()) As Long
      Using cmd As MySqlCommand = MakeCommand(sql, args)
        cmd.ExecuteNonQuery()
        Return cmd.LastInsertedId
      End Using
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Public Function Scalar(sql As String, ParamArray args As Object()) As Object
      Using cmd As MySqlCommand = MakeCommand(sql, args)
        Dim value As Object = cmd.ExecuteScalar()
        Return If(TypeOf value Is DBNull, Nothing, value)
      End Using
    End Function

    Public Function DoReadQuery(sql As String, ByRef rs As ADORecordset, Optional logErrors As Boolean = True, Optional unused As Boolean = True) As Boolean
      Try
        rs = New ADORecordset(Query(sql))
        Return True
      Catch ex As MySqlException
        If logErrors AndAlso m_debug IsNot Nothing Then m_debug.Log(10, "DoReadQuery failed: " & ex.Message & " SQL: " & sql)
        rs = New ADORecordset(New DataTable())
        Return False
      End Try
    End Function

    Public Shared Function RowToDictionary(row As DataRow) As SILDictionary(Of String, String)
      Dim result As New SILDictionary(Of String, String)
      For Each col As DataColumn In row.Table.Columns
        result(col.ColumnName) = MakeNonNull(row(col), "")
      Next
      Return result
    End Function

    ''' <summary>The first row as column name to text, or Nothing when there is none.</summary>
    Public Function DoReadQueryRow(sql As String, Optional logErrors As Boolean = True) As SILDictionary(Of String, String)
      Dim table As DataTable = Query(sql)
      If table.Rows.Count = 0 Then Return Nothing
      Return RowToDictionary(table.Rows(0))
    End Function

    Public Function DoUpdateQuery(sql As String) As Integer
      Return Execute(sql)
    End Function

    ''' <summary>The named column (the first when fieldName is empty) of the first row, or "".</summary>
    Public Function GetValue(sql As String, fieldName As String) As String
      Dim table As DataTable = Query(sql)
      If table.Rows.Count = 0 Then Return ""
      If String.IsNullOrEmpty(fieldName) Then Return MakeNonNull(table.Rows(0)(0), "")
      Return MakeNonNull(table.Rows(0)(fieldName), "")
    End Function

    Public Function Exists(sql As String, Optional logErrors As Boolean = True) As Boolean
      Return Query(sql).Rows.Count > 0
    End Function

    Public Shared Function MakeNonNull(value As Object, defaultValue As String) As String
      If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
      If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
      If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
      Return CStr(value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      If m_conn IsNot Nothing Then
        m_conn.Dispose()
        m_conn = Nothing
      End If
    End Sub

  End Class

End Namespace
