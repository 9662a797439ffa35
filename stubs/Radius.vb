' STAND-IN for the maker's RADIUS client library ValvoVex.Net.Radius, which no registry serves:
' RadiusClient sends an Access-Request (RFC 2865) with the user's password hidden as PAP, over UDP,
' signed with a Message-Authenticator (RFC 3579), and reads Access-Accept or Access-Reject.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

Namespace ValvoVex.Net.Radius

  Public Class RadiusClient

    Private ReadOnly m_server As String
    Private ReadOnly m_port As Integer
    Private ReadOnly m_secret As Byte()

    ''' <summary>Port 0 means RADIUS's own, 1812.</summary>
    Public Sub New(server As String, port As Integer, secret As String)
      m_server = server
      m_port = If(port = 0, 1812, port)
      m_secret = Text.Encoding.UTF8.GetBytes(If(secret, ""))
    End Sub

    ''' <summary>Waits this long for each try, 3 tries.</summary>
    Public Property TimeoutMilliseconds As Integer = 3000

    ''' <summary>True on Access-Accept, False on Access-Reject; throws when no valid answer comes.</summary>
    Public Function AuthenticateUser(user As String, password As String, ByRef authenticated As Boolean) As Boolean
      If String.IsNullOrEmpty(m_server) Then Throw New ArgumentException("No RADIUS server given")
      Dim id As Byte = CByte(New Random().Next(256))
      Dim authenticator(15) As Byte
      Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
        rng.GetBytes(authenticator)
      End Using
      Dim attrs As New List(Of Byte)
      AddAttribute(attrs, 1, Text.Encoding.UTF8.GetBytes(If(user, "")))
      AddAttribute(attrs, 2, HidePassword(Text.Encoding.UTF8.GetBytes(If(password, "")), authenticator))
      AddAttribute(attrs, 32, Text.Encoding.ASCII.GetBytes("ValvoVexDMZ"))
      Dim signAt As Integer = 20 + attrs.Count + 2
      AddAttribute(attrs, 80, New Byte(15) {})
      Dim packet As Byte() = MakePacket(1, id, authenticator, attrs)
      Using hmac As New HMACMD5(m_secret)
        Array.Copy(hmac.ComputeHash(packet), 0, packet, signAt, 16)
      End Using

      Using udp As New UdpClient(AddressFamily.InterNetwork)
        udp.Client.ReceiveTimeout = TimeoutMilliseconds
        udp.Connect(m_server, m_port)
        For attempt As Integer = 1 To 3
          udp.Send(packet, packet.Length)
          Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(TimeoutMilliseconds)
          While DateTime.UtcNow < deadline
            Dim reply As Byte()
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Try
              reply = udp.Receive(from)
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
              Exit While
            End Try
            If IsAnswer(reply, id, authenticator) Then
              If reply(0) = 2 Then
                authenticated = True
              ElseIf reply(0) = 3 Then
                authenticated = False
              Else
                Throw New ApplicationException("Unexpected RADIUS answer code " & reply(0))
              End If
              Return authenticated
            End If
          End While
        Next
      End Using
      Throw New TimeoutException("No valid answer from RADIUS server " & m_server & ":" & m_port & " (wrong host, port or shared secret?)")
    End Function

    Private Shared Sub AddAttribute(attrs As List(Of Byte), type As Byte, value As Byte())
      attrs.Add(type)
      attrs.Add(CByte(value.Length + 2))
      attrs.AddRange(value)
    End Sub

    Private Shared Function MakePacket(code As Byte, id As Byte, authenticator As Byte(), attrs As List(Of Byte)) As Byte()
      Dim length As Integer = 20 + attrs.Count
      Dim packet As New List(Of Byte) From {code, id, CByte(length >> 8), CByte(length And 255)}
      packet.AddRange(authenticator)
      packet.AddRange(attrs)
      Return packet.ToArray()
    End Function

    ''' <summary>User-Password: the password padded to 16-byte blocks, each XORed with MD5(secret + previous block).</summary>
    Private Function HidePassword(password As Byte(), authenticator As Byte()) As Byte()
      Dim blocks As Integer = Math.Max(1, (password.Length + 15) \ 16)
      Dim result(blocks * 16 - 1) As Byte
      Array.Copy(password, result, password.Length)
      Dim previous As Byte() = authenticator
      Using md5 As MD5 = MD5.Create()
        For b As Integer = 0 To blocks - 1
          Dim hash As Byte() = md5.ComputeHash(m_secret.Concat(previous).ToArray())
          For i As Integer = 0 To 15
            result(b * 16 + i) = result(b * 16 + i) Xor hash(i)
          Next
          previous = result.Skip(b * 16).Take(16).ToArray()
        Next
      End Using
      Return result
    End Function

    ''' <summary>An answer to our request: same identifier and a Response Authenticator made with our secret.</summary>
    Private Function IsAnswer(reply As Byte(), id As Byte, authenticator As Byte()) As Boolean
      If reply.Length < 20 OrElse reply(1) <> id Then Return False
      Dim length As Integer = reply(2) * 256 + reply(3)
      If length < 20 OrElse length > reply.Length Then Return False
      Dim check As Byte() = reply.Take(4).Concat(authenticator).Concat(reply.Skip(20).Take(length - 20)).Concat(m_secret).ToArray()
      Using md5 As MD5 = MD5.Create()
        Return md5.ComputeHash(check).SequenceEqual(reply.Skip(4).Take(16))
      End Using
    End Function

  End Class

End Namespace
