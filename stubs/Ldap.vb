' STAND-IN for the maker's LDAP client library ValvoVex.Net.Ldap (LdapClient, LdapAdminClient),
' which no registry serves. It hands the protocol work on to Mono's Novell.Directory.Ldap.
' The server path is an LDAP URL or host[:port][/base DN] ("ldaps://" for TLS): ldap://127.0.0.1:389/dc=example,dc=org.
' A login string names the bind DN; "[username]" in it stands for the user, or the user is appended.
Imports Novell.Directory.Ldap

Namespace ValvoVex.Net.Ldap

  ''' <summary>What both clients share: the server path, the connection and the messages.</summary>
  Public MustInherit Class LdapClientBase

    Protected ReadOnly Host As String
    Protected ReadOnly Port As Integer
    Protected ReadOnly Secure As Boolean
    Protected ReadOnly BaseDN As String
    Private ReadOnly m_errors As New Text.StringBuilder()
    Private ReadOnly m_diag As New Text.StringBuilder()

    Public Property ErrorMessage As String = ""

    Protected Sub New(server As String)
      If server Is Nothing Then server = ""
      If Not server.Contains("://") Then server = "ldap://" & server
      Dim url As New Uri(server)
      Secure = url.Scheme.ToLower() = "ldaps"
      Host = url.Host
      Port = If(url.IsDefaultPort OrElse url.Port <= 0, If(Secure, 636, 389), url.Port)
      BaseDN = Uri.UnescapeDataString(url.AbsolutePath.TrimStart("/"c))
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
        Dim results As LdapSearchResults = conn.Search(BaseDN, LdapConnection.SCOPE_SUB, filter, attrs, False)
        Dim count As Integer = 0
        While results.hasMore()
          Dim entry As LdapEntry = results.next()
          count += 1
          Diag("Found '" & entry.DN & "'")
          If found Is Nothing Then
            found = New Hashtable()
            found("dn") = entry.DN
            For Each attr As LdapAttribute In entry.getAttributeSet()
              found(attr.Name.ToLower()) = attr.StringValue
            Next
          End If
        End While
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
