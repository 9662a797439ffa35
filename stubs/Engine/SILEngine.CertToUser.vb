' STAND-IN for the back-end engine's look-up of a client certificate's user in an organisation's
' LDAP directory (part of SILEngine, see SILEngine.vb). The protocol work is the LDAP stand-in's
' LdapConnection (stubs/Ldap.vb). A server is an LDAP URL or host[:port][/base DN] ("ldaps://" for TLS).
Imports System.Security.Cryptography.X509Certificates
Imports ValvoVex.Net.Ldap

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    ''' <summary>
    ''' Looks the certificate's user up in the primary server, then in the backup when the primary
    ''' can't be reached: the entries of the user object class whose matchField holds the
    ''' certificate's value (certValue 1: subject CN, 2: e-mail address, 3: subject alternative name,
    ''' else the whole subject); with mustMatchLDAPCert the entry's certField must also hold this very
    ''' certificate. Answers the first such entry's usernameField, "" when there is none.
    ''' </summary>
    Public Function FindLDAPUserWithCertAndBackupServer(serverType As Integer, primaryServer As String, primaryLogin As String, primaryPassword As String,
                                                        backupServer As String, backupLogin As String, backupPassword As String, userObjClass As String,
                                                        usernameField As String, certField As String, certValue As Integer, matchField As String,
                                                        cert As X509Certificate2, mustMatchLDAPCert As Boolean) As String
      Dim value As String
      Select Case certValue
        Case 1 : value = siGlobs.objUtility.ExtractFieldFromCertSubject(cert.Subject, "CN")
        Case 2 : value = cert.GetNameInfo(X509NameType.EmailName, False)
        Case 3 : value = siGlobs.objUtility.ExtractSubjectAlternativeNameFromCert(cert)
        Case Else : value = cert.Subject
      End Select
      Dim filter As String = "(objectClass=" & If(userObjClass = "", "*", EscapeLdapFilter(userObjClass)) & ")"
      If matchField <> "" Then filter = "(&" & filter & "(" & matchField & "=" & EscapeLdapFilter(value) & "))"
      For Each server As String() In {New String() {primaryServer, primaryLogin, primaryPassword}, New String() {backupServer, backupLogin, backupPassword}}
        If String.IsNullOrEmpty(server(0)) Then Continue For
        Try
          Return FindLDAPUser(server(0), server(1), server(2), filter, usernameField, certField, If(mustMatchLDAPCert, cert, Nothing))
        Catch ex As LdapException
          siGlobs.objDebug.Log(30, "FindLDAPUserWithCertAndBackupServer: " & server(0) & ": " & ex.Message)
        End Try
      Next
      Return ""
    End Function

    Private Shared Function FindLDAPUser(server As String, login As String, password As String, filter As String, usernameField As String,
                                         certField As String, mustHoldCert As X509Certificate2) As String
      If Not server.Contains("://") Then server = "ldap://" & server
      Dim url As New Uri(server)
      Dim conn As New LdapConnection()
      conn.SecureSocketLayer = url.Scheme.ToLower() = "ldaps"
      Try
        conn.Connect(url.Host, If(url.IsDefaultPort OrElse url.Port <= 0, If(conn.SecureSocketLayer, 636, 389), url.Port))
        conn.Bind(login, password)
        For Each entry As LdapEntry In conn.Search(Uri.UnescapeDataString(url.AbsolutePath.TrimStart("/"c)), LdapConnection.SCOPE_SUB, filter, {usernameField, certField}, False)
          Dim name As String = entry.StringValue(usernameField)
          If name Is Nothing Then Continue For
          If mustHoldCert IsNot Nothing AndAlso Not HoldsCert(If(entry.Attributes.ContainsKey(certField), entry.Attributes(certField), Nothing), mustHoldCert) Then Continue For
          Return name
        Next
        Return ""
      Finally
        If conn.Connected Then conn.Disconnect()
      End Try
    End Function

    Private Shared Function HoldsCert(values As List(Of Byte()), cert As X509Certificate2) As Boolean
      If values Is Nothing Then Return False
      For Each bytes As Byte() In values
        If bytes.SequenceEqual(cert.RawData) Then Return True
      Next
      Return False
    End Function

    Private Shared Function EscapeLdapFilter(value As String) As String
      Return If(value, "").Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

  End Class

End Namespace
