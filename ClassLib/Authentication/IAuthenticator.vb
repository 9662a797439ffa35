Namespace ValvoVex.DMZ.ClassLib.Authentication

  ''' <summary>
  ''' A way of proving who a user is other than a password (SAML assertion, password-change code):
  ''' SILUser.SignonWithAuthenticator calls Authenticate and, when it answers True, signs on the
  ''' user whose login name it gives.
  ''' </summary>
  Public Interface IAuthenticator
    ''' <summary>True when the proof holds; LoginName then names the user.</summary>
    Function Authenticate() As Boolean
    ReadOnly Property LoginName As String
    ''' <summary>Why Authenticate failed.</summary>
    ReadOnly Property StatusDescription As String
  End Interface

End Namespace
