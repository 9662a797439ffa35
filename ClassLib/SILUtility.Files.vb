Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUtility

    ''' <summary>The extension of a file name, without the dot ("" when there is none).</summary>
    Public Function GetFileExtension(fileName As String) As String
      If String.IsNullOrEmpty(fileName) Then Return ""
      Dim dot As Integer = fileName.LastIndexOf("."c)
      If dot < 0 OrElse dot < fileName.LastIndexOfAny({"/"c, "\"c}) Then Return ""
      Return fileName.Substring(dot + 1)
    End Function

    ''' <summary>The text without CR and LF (so that it can go into a header); spaces in their place when asked.</summary>
    Public Function CRLFClean(text As String, Optional withSpaces As Boolean = False) As String
      If text Is Nothing Then Return ""
      Return text.Replace(vbCrLf, If(withSpaces, " ", "")).Replace(vbCr, If(withSpaces, " ", "")).Replace(vbLf, If(withSpaces, " ", ""))
    End Function

    ''' <summary>A Content-Disposition value: the type ("attachment", "inline") and the file name, also in RFC 5987 form.</summary>
    Public Shared Function MakeContentDispositionAttachmentValue(fileName As String, dispositionType As String) As String
      Dim plain As New Text.StringBuilder()
      For Each c As Char In If(fileName, "")
        plain.Append(If(AscW(c) < 32 OrElse AscW(c) > 126 OrElse c = """"c OrElse c = "\"c, "_"c, c))
      Next
      Return dispositionType & "; filename=""" & plain.ToString() & """; filename*=UTF-8''" & Uri.EscapeDataString(If(fileName, ""))
    End Function


    ''' <summary>The browser (product, version, platform, major version) a User-Agent names.</summary>
    Public Sub DetectBrowser(userAgent As String, ByRef product As String, ByRef version As String, ByRef platform As String, ByRef majorVersion As String, ByRef firefoxPre1 As Boolean)
      Dim ua As String = If(userAgent, "")
      product = ""
      version = ""
      For Each known As String() In {New String() {"Edg", "Edge"}, New String() {"OPR", "Opera"}, New String() {"Chrome", "Chrome"}, New String() {"Firefox", "Firefox"},
                                      New String() {"MSIE", "IE"}, New String() {"rv:", "IE"}, New String() {"Version", "Safari"}}
        If known(0) = "rv:" AndAlso Not ua.Contains("Trident/") Then Continue For
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(ua, Text.RegularExpressions.Regex.Escape(known(0)) & "[/ :]?([0-9][0-9.]*)")
        If m.Success Then
          product = known(1)
          version = m.Groups(1).Value
          Exit For
        End If
      Next
      platform = ""
      For Each known As String In {"Windows", "Android", "iPhone", "iPad", "Mac", "Linux"}
        If ua.Contains(known) Then
          platform = known
          Exit For
        End If
      Next
      majorVersion = version.Split("."c)(0)
      firefoxPre1 = product = "Firefox" AndAlso Val(majorVersion) < 1
    End Sub

  End Class

End Namespace
