' STAND-IN for the maker's LDAP client library ValvoVex.Net.Ldap (LdapClient, LdapAdminClient),
' which no registry serves. It speaks LDAPv3 itself (simple bind, search and unbind over TCP or
' TLS, BER-encoded) through LdapConnection below: Mono's Novell.Directory.Ldap aborts its reader
' thread on disconnect, which on this Mono brings the whole web host down.
' The server path is an LDAP URL or host[:port][/base DN] ("ldaps://" for TLS): ldap://127.0.0.1:389/dc=example,dc=org.
' A login string names the bind DN; "[username]" in it stands for the user, or the user is appended.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

Namespace ValvoVex.Net.Ldap

  ''' <summary>An LDAP result other than success.</summary>
  Public Class LdapException
    Inherits Exception

    Public Const INAPPROPRIATE_AUTHENTICATION As Integer = 48
    Public Const INVALID_CREDENTIALS As Integer = 49
    Public Const UNWILLING_TO_PERFORM As Integer = 53

    Public ReadOnly Property ResultCode As Integer
    Public ReadOnly Property LdapErrorMessage As String

    Public Sub New(resultCode As Integer, message As String)
      MyBase.New("LDAP result " & resultCode & If(String.IsNullOrEmpty(message), "", ": " & message))
      Me.ResultCode = resultCode
      LdapErrorMessage = message
    End Sub

    Public Function resultCodeToString() As String
      Select Case ResultCode
        Case 32 : Return "No Such Object"
        Case INAPPROPRIATE_AUTHENTICATION : Return "Inappropriate Authentication"
        Case INVALID_CREDENTIALS : Return "Invalid Credentials"
        Case 50 : Return "Insufficient Access Rights"
        Case UNWILLING_TO_PERFORM : Return "Unwilling To Perform"
        Case 81 : Return "Server Down"
        Case 87 : Return "Filter Error"
        Case 91 : Return "Connect Error"
        Case Else : Return "LDAP Error"
      End Select
    End Function
  End Class

  ''' <summary>A directory entry: its DN and its attributes' values.</summary>
  Public Class LdapEntry
    Public Property DN As String
    Public ReadOnly Attributes As New Dictionary(Of String, List(Of Byte()))(StringComparer.OrdinalIgnoreCase)

    Public Function StringValue(name As String) As String
      If Not Attributes.ContainsKey(name) OrElse Attributes(name).Count = 0 Then Return Nothing
      Return Text.Encoding.UTF8.GetString(Attributes(name)(0))
    End Function
  End Class

  ''' <summary>One LDAPv3 connection: simple bind, search and unbind, BER-encoded.</summary>
  Public Class LdapConnection
    Implements IDisposable

    Public Const SCOPE_BASE As Integer = 0
    Public Const SCOPE_SUB As Integer = 2

    Private m_client As TcpClient
    Private m_stream As Stream
    Private m_messageID As Integer

    Public Property SecureSocketLayer As Boolean

    Public ReadOnly Property Connected As Boolean
      Get
        Return m_client IsNot Nothing AndAlso m_client.Connected
      End Get
    End Property

    Public Sub Connect(host As String, port As Integer)
      m_client = New TcpClient()
      Try
        If Not m_client.ConnectAsync(host, port).Wait(10000) Then Throw New LdapException(91, "Timed out connecting to " & host & ":" & port)
      Catch ex As AggregateException
        Throw New LdapException(91, ex.InnerException.Message)
      End Try
      m_client.ReceiveTimeout = 30000
      m_stream = m_client.GetStream()
      If SecureSocketLayer Then
        Dim ssl As New SslStream(m_stream)
        ssl.AuthenticateAsClient(host)
        m_stream = ssl
      End If
    End Sub

    Public Sub Bind(dn As String, password As String)
      Send(Tlv(&H60, Int(2, 3), Str(4, dn), Str(&H80, password)))
      CheckResult(Receive())
    End Sub

    ''' <summary>The entries under baseDN (scope 0 the base itself, 2 the whole subtree) that fit the filter.</summary>
    Public Function Search(baseDN As String, scope As Integer, filter As String, attrs As String(), typesOnly As Boolean) As List(Of LdapEntry)
      Dim attrList As New List(Of Byte())
      For Each a As String In If(attrs, New String() {})
        attrList.Add(Str(4, a))
      Next
      Dim pos As Integer = 0
      Send(Tlv(&H63, Str(4, baseDN), Int(10, scope), Int(10, 0), Int(2, 0), Int(2, 0), Tlv(1, New Byte() {If(typesOnly, CByte(255), CByte(0))}), ParseFilter(filter, pos), Tlv(&H30, attrList.ToArray())))
      Dim entries As New List(Of LdapEntry)
      Do
        Dim op As Ber = Receive()
        If op.Tag = &H64 Then
          Dim entry As New LdapEntry With {.DN = op.Children(0).Text}
          For Each attr As Ber In op.Children(1).Children
            entry.Attributes(attr.Children(0).Text) = attr.Children(1).Children.Select(Function(v) v.Content).ToList()
          Next
          entries.Add(entry)
        ElseIf op.Tag = &H65 Then
          CheckResult(op)
          Return entries
        End If
      Loop
    End Function

    Public Function Read(dn As String) As LdapEntry
      Dim found As List(Of LdapEntry) = Search(dn, SCOPE_BASE, "(objectClass=*)", Nothing, False)
      If found.Count = 0 Then Throw New LdapException(32, "No such object: " & dn)
      Return found(0)
    End Function

    ''' <summary>Sends the unbind request and closes the connection.</summary>
    Public Sub Disconnect()
      Try
        If Connected Then Send(New Byte() {&H42, 0})
      Catch ex As IOException
      End Try
      Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If m_stream IsNot Nothing Then m_stream.Dispose()
      If m_client IsNot Nothing Then m_client.Close()
      m_client = Nothing
    End Sub

    Private Sub Send(op As Byte())
      m_messageID += 1
      Dim message As Byte() = Tlv(&H30, Int(2, m_messageID), op)
      m_stream.Write(message, 0, message.Length)
      m_stream.Flush()
    End Sub

    ''' <summary>The protocol operation of the next message.</summary>
    Private Function Receive() As Ber
      Return Ber.Read(m_stream).Children(1)
    End Function

    Private Shared Sub CheckResult(op As Ber)
      Dim code As Integer = op.Children(0).Content.Aggregate(0, Function(acc, b) acc * 256 + b)
      If code <> 0 Then Throw New LdapException(code, op.Children(2).Text)
    End Sub

    Private Shared Function Tlv(tag As Integer, ParamArray parts As Byte()()) As Byte()
      Dim content As Byte() = parts.SelectMany(Function(p) p).ToArray()
      Dim length As New List(Of Byte)
      If content.Length < 128 Then
        length.Add(CByte(content.Length))
      Else
        Dim n As Integer = content.Length
        While n > 0
          length.Insert(0, CByte(n And 255))
          n >>= 8
        End While
        length.Insert(0, CByte(&H80 Or length.Count))
      End If
      Return New Byte() {CByte(tag)}.Concat(length).Concat(content).ToArray()
    End Function

    Private Shared Function Str(tag As Integer, value As String) As Byte()
      Return Tlv(tag, Text.Encoding.UTF8.GetBytes(If(value, "")))
    End Function

    Private Shared Function Int(tag As Integer, value As Integer) As Byte()
      Dim bytes As New List(Of Byte) From {CByte(value And 255)}
      value >>= 8
      While value > 0 OrElse bytes(0) >= 128
        bytes.Insert(0, CByte(value And 255))
        value >>= 8
      End While
      Return Tlv(tag, bytes.ToArray())
    End Function

    ''' <summary>An RFC 4515 filter string, read from pos, in its BER form.</summary>
    Private Shared Function ParseFilter(filter As String, ByRef pos As Integer) As Byte()
      If pos >= filter.Length OrElse filter(pos) <> "("c Then Throw New LdapException(87, "Bad search filter: " & filter)
      pos += 1
      Dim result As Byte()
      If "&|!".IndexOf(filter(pos)) >= 0 Then
        Dim tag As Integer = &HA0 + "&|!".IndexOf(filter(pos))
        pos += 1
        Dim parts As New List(Of Byte())
        While pos < filter.Length AndAlso filter(pos) = "("c
          parts.Add(ParseFilter(filter, pos))
        End While
        result = Tlv(tag, parts.ToArray())
      Else
        Dim close As Integer = filter.IndexOf(")"c, pos)
        If close < 0 Then Throw New LdapException(87, "Bad search filter: " & filter)
        Dim item As String = filter.Substring(pos, close - pos)
        Dim eq As Integer = item.IndexOf("="c)
        Dim attr As String = item.Substring(0, eq)
        Dim value As String = item.Substring(eq + 1)
        If attr.EndsWith(">") OrElse attr.EndsWith("<") OrElse attr.EndsWith("~") Then
          result = Tlv(If(attr.EndsWith(">"), &HA5, If(attr.EndsWith("<"), &HA6, &HA8)), Str(4, attr.Substring(0, attr.Length - 1)), Tlv(4, Unescape(value)))
        ElseIf value = "*" Then
          result = Str(&H87, attr)
        ElseIf value.Contains("*") Then
          Dim pieces As String() = value.Split("*"c)
          Dim subs As New List(Of Byte())
          For i As Integer = 0 To pieces.Length - 1
            If pieces(i) <> "" Then subs.Add(Tlv(If(i = 0, &H80, If(i = pieces.Length - 1, &H82, &H81)), Unescape(pieces(i))))
          Next
          result = Tlv(&HA4, Str(4, attr), Tlv(&H30, subs.ToArray()))
        Else
          result = Tlv(&HA3, Str(4, attr), Tlv(4, Unescape(value)))
        End If
        pos = close
      End If
      pos += 1
      Return result
    End Function

    ''' <summary>A filter value's bytes with its \XX escapes undone.</summary>
    Private Shared Function Unescape(value As String) As Byte()
      Dim bytes As New List(Of Byte)
      Dim i As Integer = 0
      While i < value.Length
        If value(i) = "\"c AndAlso i + 2 < value.Length Then
          bytes.Add(Convert.ToByte(value.Substring(i + 1, 2), 16))
          i += 3
        Else
          bytes.AddRange(Text.Encoding.UTF8.GetBytes(value(i)))
          i += 1
        End If
      End While
      Return bytes.ToArray()
    End Function

    ''' <summary>A decoded BER element.</summary>
    Private Class Ber
      Public Tag As Integer
      Public Content As Byte()
      Public Children As New List(Of Ber)

      Public ReadOnly Property Text As String
        Get
          Return System.Text.Encoding.UTF8.GetString(Content)
        End Get
      End Property

      Public Shared Function Read(stream As Stream) As Ber
        Dim tag As Integer = ReadByte(stream)
        Dim length As Integer = ReadByte(stream)
        If length >= 128 Then
          Dim n As Integer = length And 127
          length = 0
          For i As Integer = 1 To n
            length = length * 256 + ReadByte(stream)
          Next
        End If
        Dim content(length - 1) As Byte
        Dim got As Integer = 0
        While got < length
          Dim r As Integer = stream.Read(content, got, length - got)
          If r <= 0 Then Throw New LdapException(81, "The server closed the connection")
          got += r
        End While
        Dim element As New Ber With {.Tag = tag, .Content = content}
        If (tag And &H20) <> 0 Then
          Using inner As New MemoryStream(content)
            While inner.Position < inner.Length
              element.Children.Add(Read(inner))
            End While
          End Using
        End If
        Return element
      End Function

      Private Shared Function ReadByte(stream As Stream) As Integer
        Dim b As Integer = stream.ReadByte()
        If b < 0 Then Throw New LdapException(81, "The server closed the connection")
        Return b
      End Function
    End Class

  End Class

  ''' <summary>What both clients share: the server path, the connection and the messages.</summary>
  Public MustInherit Class LdapClientBase

    Private ReadOnly m_server As String
    Protected Host As String
    Protected Port As Integer
    Protected Secure As Boolean
    Protected BaseDN As String
    Private ReadOnly m_errors As New Text.StringBuilder()
    Private ReadOnly m_diag As New Text.StringBuilder()

    Public Property ErrorMessage As String = ""

    ''' <summary>Keeps the server path; Bind reads it.</summary>
    Protected Sub New(server As String)
      m_server = If(server, "")
    End Sub

    Public ReadOnly Property ErrorMessages As String
      Get
        Return m_errors.ToString()
      End Get
    End Property

    Public ReadOnly Property DiagnosticMessages As String
      Get
        Return m_diag.ToString()
      End Get
    End Property

    Protected Sub Diag(text As String)
      m_diag.AppendLine(text)
    End Sub

    Protected Sub Fail(text As String)
      ErrorMessage = text
      m_errors.AppendLine(text)
    End Sub

    Protected Shared Function Describe(ex As LdapException) As String
      Return ex.resultCodeToString() & " (" & ex.ResultCode & ")" & If(String.IsNullOrEmpty(ex.LdapErrorMessage), "", ": " & ex.LdapErrorMessage)
    End Function

    ''' <summary>Connects and binds; False when the server refuses the credentials, an exception when it can't be reached.</summary>
    Protected Function Bind(conn As LdapConnection, dn As String, password As String) As Boolean
      Try
        Dim url As New Uri(If(m_server.Contains("://"), m_server, "ldap://" & m_server))
        Secure = url.Scheme.ToLower() = "ldaps"
        Host = url.Host
        Port = If(url.IsDefaultPort OrElse url.Port <= 0, If(Secure, 636, 389), url.Port)
        BaseDN = Uri.UnescapeDataString(url.AbsolutePath.TrimStart("/"c))
      Catch ex As UriFormatException
        Fail("Bad server path '" & m_server & "': " & ex.Message)
        Throw
      End Try
      ' A name with an empty password would be an unauthenticated (anonymous) bind.
      If dn <> "" AndAlso String.IsNullOrEmpty(password) Then
        Fail("No password given for '" & dn & "'")
        Return False
      End If
      conn.SecureSocketLayer = Secure
      Diag("Connecting to " & Host & ":" & Port & If(Secure, " (SSL)", ""))
      Try
        conn.Connect(Host, Port)
      Catch ex As LdapException
        Fail("Unable to connect to " & Host & ":" & Port & ": " & Describe(ex))
        Throw
      End Try
      Diag("Connected; binding as '" & dn & "'")
      Try
        conn.Bind(dn, password)
      Catch ex As LdapException When ex.ResultCode = LdapException.INVALID_CREDENTIALS OrElse ex.ResultCode = LdapException.INAPPROPRIATE_AUTHENTICATION OrElse ex.ResultCode = LdapException.UNWILLING_TO_PERFORM
        Fail("Bind as '" & dn & "' refused: " & Describe(ex))
        Return False
      Catch ex As LdapException
        Fail("Bind as '" & dn & "' failed: " & Describe(ex))
        Throw
      End Try
      Diag("Bound as '" & dn & "'")
      Return True
    End Function

    Protected Shared Sub Close(conn As LdapConnection)
      Try
        If conn.Connected Then conn.Disconnect()
      Catch ex As LdapException
      End Try
    End Sub

  End Class

  ''' <summary>Authenticates a user by a simple bind with the user's own DN and password.</summary>
  Public Class LdapClient
    Inherits LdapClientBase

    Private ReadOnly m_login As String

    Public Sub New(server As String, login As String)
      MyBase.New(server)
      m_login = If(login, "")
    End Sub

    Public Function IsAuthenticated(user As String, password As String, ByRef authenticated As Boolean) As Boolean
      Dim dn As String = m_login
      If dn.IndexOf("[username]", StringComparison.OrdinalIgnoreCase) >= 0 Then
        dn = Text.RegularExpressions.Regex.Replace(dn, "\[username\]", If(user, "").Replace("$", "$$"), Text.RegularExpressions.RegexOptions.IgnoreCase)
      Else
        dn &= user
      End If
      Dim conn As New LdapConnection()
      Try
        authenticated = Bind(conn, dn, password)
      Finally
        Close(conn)
      End Try
      Return authenticated
    End Function

  End Class

  ''' <summary>Binds with an administrator's DN to look users up.</summary>
  Public Class LdapAdminClient
    Inherits LdapClientBase

    Private ReadOnly m_adminLogin As String
    Private ReadOnly m_adminPassword As String

    ''' <summary>The attributes to fetch for a user (the macros of the login template).</summary>
    Public Property MacroList As ArrayList = New ArrayList()
    Public Property UserObjClass As String = ""
    Public Property UsernameField As String = ""

    Public Sub New(server As String, adminLogin As String, adminPassword As String)
      MyBase.New(server)
      m_adminLogin = If(adminLogin, "")
      m_adminPassword = If(adminPassword, "")
    End Sub

    Private Function Open() As LdapConnection
      Dim conn As New LdapConnection()
      If Not Bind(conn, m_adminLogin, m_adminPassword) Then
        Close(conn)
        Throw New ApplicationException(ErrorMessage)
      End If
      Return conn
    End Function

    ''' <summary>Binds as the administrator and reads the base DN; throws on any failure.</summary>
    Public Sub TestConnect()
      Dim conn As LdapConnection = Open()
      Try
        Dim entry As LdapEntry = conn.Read(BaseDN)
        Diag("Read base '" & entry.DN & "'")
      Catch ex As LdapException
        Fail("Unable to read base '" & BaseDN & "': " & Describe(ex))
        Throw
      Finally
        Close(conn)
      End Try
    End Sub

    ''' <summary>
    ''' Searches the base DN for entries of UserObjClass that have UsernameField, lists each in the
    ''' diagnostic messages, and returns the first one's attributes (lower-case name to value, "dn"
    ''' too); Nothing when there is none.
    ''' </summary>
    Public Function SearchForUserAll() As Hashtable
      Dim filter As String = "(&(objectClass=" & If(UserObjClass = "", "*", UserObjClass) & ")(" & If(UsernameField = "", "objectClass", UsernameField) & "=*))"
      Dim attrs As String() = Nothing
      If MacroList IsNot Nothing AndAlso MacroList.Count > 0 Then attrs = MacroList.Cast(Of Object).Select(Function(m) CStr(m)).Where(Function(m) m <> "").ToArray()
      Dim conn As LdapConnection = Open()
      Dim found As Hashtable = Nothing
      Try
        Diag("Searching '" & BaseDN & "' for " & filter)
        Dim count As Integer = 0
        For Each entry As LdapEntry In conn.Search(BaseDN, LdapConnection.SCOPE_SUB, filter, attrs, False)
          count += 1
          Diag("Found '" & entry.DN & "'")
          If found Is Nothing Then
            found = New Hashtable()
            found("dn") = entry.DN
            For Each name As String In entry.Attributes.Keys
              found(name.ToLower()) = entry.StringValue(name)
            Next
          End If
        Next
        Diag(count & " entries found")
      Catch ex As LdapException
        Fail("Search failed: " & Describe(ex))
        Throw
      Finally
        Close(conn)
      End Try
      Return found
    End Function

  End Class

End Namespace
