' STAND-IN for the product's user sub-engine (objEngine.userEngine): its user list, password
' changes and certificates and keys (certinfo table).
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports ValvoVex.DMZ.Application.Contracts.Users

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class UserEngine

    ''' <summary>
    ''' Users of the organisation as XML, UserListLength (objUser) at most. filter "all" or a
    ''' permission; sortColumn/order; criteria matches login, name or e-mail; startAt skips rows.
    ''' </summary>
    Public Function UserListXml(filter As String, sortColumn As String, sortOrder As String, criteria As String,
                                s5 As String, s6 As String, s7 As String, startAt As String) As String
      Dim sql As String = "SELECT Username, LoginName, RealName, Email, Permission, Status FROM users WHERE InstID=@p0"
      If IsNumeric(filter) Then sql &= " AND Permission=" & CInt(filter)
      If Not String.IsNullOrEmpty(criteria) Then sql &= " AND (LoginName LIKE @p1 OR RealName LIKE @p1 OR Email LIKE @p1)"
      Dim orderBy As String = "LoginName"
      For Each allowed As String In {"Username", "LoginName", "RealName", "Email", "Permission", "Status"}
        If String.Equals(allowed, sortColumn, StringComparison.OrdinalIgnoreCase) Then orderBy = allowed
      Next
      sql &= " ORDER BY " & orderBy & If(LCase(sortOrder) = "desc", " DESC", " ASC")
      Dim length As Integer = CType(siGlobs.objUser, Application.Contracts.Users.UserDto).UserListLength
      sql &= " LIMIT " & If(length > 0, length, 1000) & " OFFSET " & If(IsNumeric(startAt), Math.Max(0, CInt(startAt)), 0)
      Return TableXml(Wrap.Query(sql, InstID, "%" & criteria & "%"), "Users", "User")
    End Function

    ''' <summary>Sets a new password (both entries must match and meet the organisation's length).</summary>
    Public Function UserChangePassword(username As String, oldPassword As String, newPassword As String, newPassword2 As String,
                                       s5 As String, n6 As Integer, s7 As String, b8 As Boolean, s9 As String, s10 As String,
                                       n11 As Integer, s12 As String) As Boolean
      If newPassword <> newPassword2 Then Return Fail(2850, "The two new passwords differ.")
      If Len(newPassword) < Math.Max(1, siGlobs.objUser.InstPassLength) Then Return Fail(2850, "The password must have at least " & siGlobs.objUser.InstPassLength & " characters.")
      If oldPassword <> vbNullChar Then
        Dim user As DataRow = UserRow(username)
        If user Is Nothing OrElse SILCrypt.HashPassword(CStr(user("Salt")), oldPassword) <> CStr(user("Password")) Then Return Fail(2025, siGlobs.objI11N.GetMsg(20006))
      End If
      Dim salt As String = Guid.NewGuid().ToString("N")
      If Wrap.Execute("UPDATE users SET Salt=@p1, Password=@p2, MustChangePassword=0 WHERE Username=@p0", username, salt, SILCrypt.HashPassword(salt, newPassword)) = 0 Then
        Return Fail(2850, siGlobs.objI11N.GetMsg(60001))
      End If
      Return True
    End Function

    ''' <summary>The ID of the user's home folder (the folder at users.HomeFolderPath); "" when none.</summary>
    Public Function UserGetHomeFolderID(username As String) As String
      Dim path As String = UserGetHomeFolder(username)
      If path = "" Then Return ""
      Dim id As String = siGlobs.objEngine.folderEngine.FolderPathToID(path, Nothing, False, False)
      Return If(Val(id) > 0, id, "")
    End Function

#Region "Certificates and keys"

    Private Function AddCertInfo(username As String, dataType As Integer, data As String) As String
      Dim inst As Object = Wrap.Scalar("SELECT InstID FROM users WHERE Username=@p0", username)
      If inst Is Nothing Then
        Fail(2850, siGlobs.objI11N.GetMsg(60001))
        Return ""
      End If
      Dim id As String = ""
      siGlobs.objUtility.MakeNewCertID(id)
      Wrap.Execute("INSERT INTO certinfo (ID, Username, InstID, CertType, DataType, Timestamp, CertData) VALUES (@p0, @p1, @p2, 1, @p3, @p4, @p5)", id, username, inst, dataType, Date.Now, data)
      Return id
    End Function

    ''' <summary>Registers an X.509 certificate (PEM or base64 DER, XHTML-escaped) by its SHA-1 hash.</summary>
    Public Function UserCertImportFromString(username As String, certText As String) As String
      Dim cert As X509Certificate2
      Try
        Dim body As String = SILUtility.XHTMLUnClean(certText)
        body = Text.RegularExpressions.Regex.Replace(body, "-----[^-]+-----|\s", "")
        cert = New X509Certificate2(Convert.FromBase64String(body))
      Catch ex As Exception
        Fail(2850, "The certificate or key could not be read.")
        Return ""
      End Try
      Return AddCertInfo(username, 1, cert.Thumbprint.ToLower())
    End Function

    ''' <summary>Registers an SSH public key ("type base64 [comment]") by its MD5 fingerprint.</summary>
    Public Function UserKeyAdd(username As String, publicKey As String) As String
      Dim parts As String() = Split(Trim(If(publicKey, "")), " ")
      Dim blob As Byte()
      Try
        blob = Convert.FromBase64String(If(parts.Length > 1, parts(1), parts(0)))
      Catch ex As FormatException
        Fail(2850, "The certificate or key could not be read.")
        Return ""
      End Try
      Using md5 As MD5 = MD5.Create()
        Return AddCertInfo(username, 4, BitConverter.ToString(md5.ComputeHash(blob)).Replace("-", ":").ToLower())
      End Using
    End Function

    Public Function UserCertAdd(username As String, publicKey As String, cert As String, b As Boolean) As String
      Dim ids As New List(Of String)
      If Not String.IsNullOrEmpty(publicKey) Then ids.Add(UserKeyAdd(username, publicKey))
      If Not String.IsNullOrEmpty(cert) Then ids.Add(UserCertImportFromString(username, cert))
      Return String.Join(",", ids)
    End Function

    Public Function UserGetCertKeyDetails(username As String) As String
      Return TableXml(Wrap.Query("SELECT ID, CertType, CASE DataType WHEN 4 THEN 'key' ELSE 'cert' END AS Kind, CertData AS Hash, Timestamp FROM certinfo WHERE Username=@p0 ORDER BY Timestamp", username), "CertKeys", "CertKey")
    End Function

    Public Function UserCertDelete(username As String, certID As String, b As Boolean) As Boolean
      If Wrap.Execute("DELETE FROM certinfo WHERE Username=@p0 AND ID=@p1", username, certID) = 0 Then Return Fail(2850, "No certificate or key '" & certID & "'.")
      Return True
    End Function

#End Region

  End Class

End Namespace
