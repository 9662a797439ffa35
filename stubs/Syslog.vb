' STAND-IN for the maker's syslog library ValvoVex.Net.Syslog, which no registry serves:
' BsdSyslogSender sends one BSD syslog line (RFC 3164, "<PRI>Mmm dd hh:mm:ss host tag: text") over UDP.
Imports System.Net.Sockets

Namespace ValvoVex.Net.Syslog

  Public Enum Facility
    Kernel = 0
    User = 1
    Mail = 2
    Daemon = 3
    Auth = 4
    Syslog = 5
    Lpr = 6
    News = 7
    Uucp = 8
    Cron = 9
    AuthPriv = 10
    Ftp = 11
    Ntp = 12
    Audit = 13
    Alert = 14
    Clock = 15
    Local0 = 16
    Local1 = 17
    Local2 = 18
    Local3 = 19
    Local4 = 20
    Local5 = 21
    Local6 = 22
    Local7 = 23
  End Enum

  Public Enum Severity
    Emergency = 0
    Alert = 1
    Critical = 2
    [Error] = 3
    Warning = 4
    Notice = 5
    Info = 6
    Debug = 7
  End Enum

  Public Class BsdSyslogSender

    Private ReadOnly m_host As String
    Private ReadOnly m_port As Integer
    Private ReadOnly m_facility As Facility
    Private ReadOnly m_tag As String

    Public Sub New(host As String, port As Integer, facility As Facility, appName As String)
      If String.IsNullOrEmpty(host) Then Throw New ArgumentException("No syslog host given")
      If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException("port", port, "Not a UDP port")
      If facility < Facility.Kernel OrElse facility > Facility.Local7 Then Throw New ArgumentOutOfRangeException("facility", facility, "Not a syslog facility")
      m_host = host
      m_port = port
      m_facility = facility
      m_tag = If(appName, "")
    End Sub

    Public Sub SendMessage(severity As Severity, time As Date, message As String)
      Dim stamp As String = time.ToString("MMM ", Globalization.CultureInfo.InvariantCulture) & time.Day.ToString().PadLeft(2) & time.ToString(" HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
      Dim line As String = "<" & (CInt(m_facility) * 8 + CInt(severity)) & ">" & stamp & " " & Environment.MachineName & " " & m_tag & ": " & message
      Dim data As Byte() = Text.Encoding.UTF8.GetBytes(line)
      Using udp As New UdpClient()
        udp.Send(data, data.Length, m_host, m_port)
      End Using
    End Sub

  End Class

End Namespace
