Imports System.Net
Imports System.Net.Http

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
End Class
