Imports System.IO

Namespace ValvoVex.DMZ.Core

  ''' <summary>
  ''' The program's settings. They come from one plain settings file, App_Data/dmz.settings under
  ''' the web root (Name=Value lines); an environment variable DMZ_Name overrides a line.
  ''' </summary>
  Public Class SystemSettings

    Private Shared m_values As Dictionary(Of String, String)

    Public Shared Function GetSetting(name As String, defaultValue As String) As String
      Dim fromEnv As String = Environment.GetEnvironmentVariable("DMZ_" & name)
      If Not String.IsNullOrEmpty(fromEnv) Then Return fromEnv
      If m_values Is Nothing Then
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim file As String = Path.Combine(WebRoot, "App_Data", "dmz.settings")
        If IO.File.Exists(file) Then
          For Each line As String In IO.File.ReadAllLines(file)
            Dim eq As Integer = line.IndexOf("="c)
            If eq > 0 AndAlso Not line.TrimStart().StartsWith("#") Then values(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
          Next
        End If
        m_values = values
      End If
      If m_values.ContainsKey(name) Then Return m_values(name)
      Return defaultValue
    End Function

    ''' <summary>The physical folder of the web application.</summary>
    Public Shared ReadOnly Property WebRoot As String
      Get
        Dim root As String = System.Web.HttpRuntime.AppDomainAppPath
        If String.IsNullOrEmpty(root) Then root = Environment.GetEnvironmentVariable("DMZ_WebRoot")
        If String.IsNullOrEmpty(root) Then root = AppDomain.CurrentDomain.BaseDirectory
        Return root.TrimEnd("/"c, "\"c)
      End Get
    End Property

    ''' <summary>The URL path of the web application, without a trailing slash.</summary>
    Public Shared ReadOnly Property WebVirtualDir As String
      Get
        Dim virtualDir As String = System.Web.HttpRuntime.AppDomainAppVirtualPath
        If String.IsNullOrEmpty(virtualDir) Then Return ""
        Return virtualDir.TrimEnd("/"c)
      End Get
    End Property

    Public Shared ReadOnly Property XSLPathRoot As String
      Get
        Return Path.Combine(WebRoot, GetSetting("XSLFolder", "xsl")) & Path.DirectorySeparatorChar
      End Get
    End Property

    ''' <summary>The data folder: the file store and the log live under it.</summary>
    Public Shared ReadOnly Property FilesBaseDir As String
      Get
        Return Path.Combine(WebRoot, GetSetting("DataFolder", "App_Data/data"))
      End Get
    End Property

    Public Shared ReadOnly Property ConnectionString As String
      Get
        Return GetSetting("ConnectionString", "Server=127.0.0.1;Port=3307;Database=dmz;Uid=dmz;Pwd=;CharSet=utf8mb4;")
      End Get
    End Property

  End Class

  ''' <summary>Reads the values the program keeps in its registry key; they come from the settings file.</summary>
  Public Class RegUtility
    Public Shared Function GetSILRegValueDef(name As String, defaultValue As String) As String
      Return SystemSettings.GetSetting(name, defaultValue)
    End Function

    Public Shared Function GetSILRegValue(name As String) As String
      Return SystemSettings.GetSetting(name, "")
    End Function
  End Class

  Public Class FileUtility
    Public Shared Function ConcatDirs(ParamArray parts As String()) As String
      Return Path.Combine(parts)
    End Function
  End Class

End Namespace
