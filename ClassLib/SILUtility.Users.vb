Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The helpers of machine.aspx and of its user, group and organisation transactions, and the licence check.</summary>
  Partial Public Class SILUtility

    Friend Const LicenceRefusal As String = "No licence key is installed."

    ''' <summary>Whether a licensed feature may be used: there is no licence key, so never.</summary>
    Public Function FeatureIsValid(feature As Integer, Optional ByRef errText As String = "") As Boolean
      errText = LicenceRefusal
      Return False
    End Function

    ''' <summary>Whether the value is one of the items.</summary>
    Public Shared Function InList(Of T)(value As T, ParamArray items As T()) As Boolean
      Return ListUtility.InList(value, items)
    End Function

    ''' <summary>Numbers and dates are read and written the English way on this thread.</summary>
    Public Sub SetCultureToEnglish()
      Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-US")
    End Sub

    ''' <summary>Whether the page asks the client for its certificate (the web server does so for the *cc.aspx pages).</summary>
    Public Function CurrentPageChecksClientCert(pageName As String) As Boolean
      Return InList(LCase(If(pageName, "")), "humancc.aspx", "machinecc.aspx")
    End Function

    ''' <summary>A new, unique ID for a certinfo row.</summary>
    Public Sub MakeNewCertID(ByRef newID As String)
      newID = Guid.NewGuid().ToString("N")
    End Sub

    ''' <summary>Whether the text is a whole number from min to max.</summary>
    Public Shared Function isValidValueInRange(value As String, min As Integer, max As Integer) As Boolean
      Dim number As Integer
      Return Integer.TryParse(value, number) AndAlso number >= min AndAlso number <= max
    End Function

    ''' <summary>"type:name" (e.g. "user:jo", "group:Sales"; no type: a user) as {entry, type, name}.</summary>
    Public Shared Function SplitUserlistEntry(entry As String) As String()
      Dim entryType As String = "", name As String = ""
      UserEngine.SplitEntry(entry, entryType, name)
      Return {entry, entryType, name}
    End Function

    Private Shared ReadOnly PasswordSets As String() = {"abcdefghijkmnopqrstuvwxyz", "ABCDEFGHJKLMNPQRSTUVWXYZ", "23456789", "!#$%*+-=?@_"}

    ''' <summary>
    ''' A random password of the organisation's length (at least 8) with a character of each of the
    ''' first strength+1 kinds (lower, upper, digit, symbol), not containing the user's name.
    ''' </summary>
    Public Shared Function MakeRandomPassword(username As String, length As Integer, strength As Integer) As String
      Dim kinds As Integer = Math.Max(1, Math.Min(PasswordSets.Length, strength + 1))
      length = Math.Max(Math.Max(8, length), kinds)
      Dim all As String = String.Concat(PasswordSets.Take(kinds))
      Using rng As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
        Dim pick = Function(chars As String) As Char
                     Dim b(3) As Byte
                     rng.GetBytes(b)
                     Return chars(CInt(BitConverter.ToUInt32(b, 0) Mod CUInt(chars.Length)))
                   End Function
        Do
          Dim chars As New List(Of Char)
          For i As Integer = 0 To length - 1
            chars.Add(pick(If(i < kinds, PasswordSets(i), all)))
          Next
          Dim password As New String(chars.OrderBy(Function(c) pick("0123456789abcdef")).ToArray())
          If String.IsNullOrEmpty(username) OrElse password.IndexOf(username, StringComparison.OrdinalIgnoreCase) < 0 Then Return password
        Loop
      End Using
    End Function

  End Class

End Namespace
