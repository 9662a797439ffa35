Imports System.Net
Imports System.Net.Http

' The tests share one running program and its database: they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Requests to the running program, with a cookie jar per instance.</summary>
Public Class Web
  Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("DMZ_URL"), "http://127.0.0.1:8080").TrimEnd("/"c)
  ''' <summary>The checkout's root folder (DMZ_ROOT, else found from the test assembly).</summary>
  Public Shared ReadOnly Root As String = If(Environment.GetEnvironmentVariable("DMZ_ROOT"), IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..")))
  Public ReadOnly Cookies As New CookieContainer()
  Public ReadOnly Client As HttpClient

  Public Sub New()
    Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
  End Sub

  Public Function [Get](path As String) As HttpResponseMessage
    Return Client.GetAsync(BaseUrl & path).Result
  End Function

  Public Function Post(path As String, ParamArray fields As String()) As HttpResponseMessage
    Dim pairs As New List(Of KeyValuePair(Of String, String))
    For i As Integer = 0 To fields.Length - 2 Step 2
      pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
    Next
    Return Client.PostAsync(BaseUrl & path, New FormUrlEncodedContent(pairs)).Result
  End Function

  Public Shared Function Text(response As HttpResponseMessage) As String
    Return response.Content.ReadAsStringAsync().Result
  End Function

  ''' <summary>Runs SQL on the program's database (DMZ_DB, default dmz) with @p0, @p1... and returns the first value.</summary>
  Public Shared Function Sql(statement As String, ParamArray args As Object()) As Object
    Dim db As String = If(Environment.GetEnvironmentVariable("DMZ_DB"), "dmz")
    Dim port As String = If(Environment.GetEnvironmentVariable("DMZ_DBPORT"), "3307")
    Using conn As New MySqlConnector.MySqlConnection("Server=127.0.0.1;Port=" & port & ";Database=" & db & ";Uid=dmz;Pwd=;CharSet=utf8mb4;")
      conn.Open()
      Using cmd As New MySqlConnector.MySqlCommand(statement, conn)
        For i As Integer = 0 To args.Length - 1
          cmd.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cmd.ExecuteScalar()
      End Using
    End Using
  End Function
End Class
