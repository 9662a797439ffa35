Imports System.Security.Cryptography

Namespace ValvoVex.DMZ.ClassLib.Authentication

  ''' <summary>Challenges the FTP and SSH servers get after a key or certificate check, for the sign-on that follows.</summary>
  Public Class ServiceAuthenticator

    ''' <summary>A new random challenge bound to the session (hex of SHA-256 over the session ID and a nonce).</summary>
    Public Shared Function CreateChallenge(sessionID As String) As String
      Dim nonce(15) As Byte
      Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
        rng.GetBytes(nonce)
      End Using
      Return SILCrypt.DMZHashOfString(If(sessionID, "") & ":" & Convert.ToBase64String(nonce))
    End Function

  End Class

  ''' <summary>
  ''' Sign-on by a password change confirmation code (passchangeconfirmations row, not expired) of
  ''' the organisation: the code names the user.
  ''' </summary>
  Public Class PasswordChangeAuthenticator
    Implements IAuthenticator

    Private ReadOnly m_globals As SILGlobals
    Private ReadOnly m_orgID As String
    Private ReadOnly m_code As String
    Private m_loginName As String = ""
    Private m_status As String = ""

    Public Sub New(globals As SILGlobals, orgID As String, code As String)
      m_globals = globals
      m_orgID = orgID
      m_code = code
    End Sub

    Public Function Authenticate() As Boolean Implements IAuthenticator.Authenticate
      Dim row As DataTable = m_globals.objWrap.Query("SELECT u.LoginName FROM passchangeconfirmations c JOIN users u ON u.Username=c.Username " &
                                                     "WHERE c.Code=@p0 AND c.InstID=@p1 AND (c.Expires IS NULL OR c.Expires>NOW())", If(m_code, ""), CInt(Val(m_orgID)))
      If row.Rows.Count = 0 Then
        m_status = "Unknown or expired password change code."
        Return False
      End If
      m_loginName = CStr(row.Rows(0)(0))
      Return True
    End Function

    Public ReadOnly Property LoginName As String Implements IAuthenticator.LoginName
      Get
        Return m_loginName
      End Get
    End Property

    Public ReadOnly Property StatusDescription As String Implements IAuthenticator.StatusDescription
      Get
        Return m_status
      End Get
    End Property

  End Class

End Namespace
