Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleLogout

Partial Public Class SILHuman

  ''' <summary>For a session signed on through SAML (samlsessions), the logout request to its identity provider; else Nothing.</summary>
  Private Function MakeSAMLLogoutRequest() As LogoutRequestGenerator
    Dim sessions As DataTable = siGlobs.objWrap.Query("SELECT IdPID, NameIDXml, SessionIndex FROM samlsessions WHERE SessionID=@p0", siGlobs.objSession.SessionId)
    If sessions.Rows.Count = 0 Then Return Nothing
    Dim nameID As New XmlDocument()
    nameID.LoadXml(CStr(sessions.Rows(0)("NameIDXml")))
    Return New LogoutRequestGenerator(siGlobs, CStr(sessions.Rows(0)("IdPID")), nameID.DocumentElement, CStr(sessions.Rows(0)("SessionIndex")))
  End Function

End Class
