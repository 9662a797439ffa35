Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class SILAjax

	''' <summary>
	''' Answers one ajax.aspx request as the session's signed-on user (anonymous without one): the
	''' JSON text of ProcessRequest's result, or the plain text when that is a single string.
	''' </summary>
	Public Function GetResponse(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As HttpApplicationState) As String
		Dim result As JToken
		m_globs = New SILGlobals()
		Try
			m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
			m_globs.InitVariables(True)
			m_globs.objDebug.Log(DebugLevels.dlEveryCall, "---------------------- ajax.aspx starting ------------------------")
			m_globs.GetOrgID("")
			m_globs.GetIncomingVariables(False)

			Dim username As String = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"), m_globs.objSession.SessionId)
			If username = "" OrElse username = "Anonymous" OrElse m_globs.objUser.fillInfo(username, False, "", False) <> 40 Then
				m_globs.objUser.ActAsAnonymousInInst(CInt(m_globs.OrgID))
			Else
				m_globs.objUser.UpdateSession()
			End If

			' Mono hands out the buffered body (GetBufferedInputStream) only once the input stream
			' has been opened; a form body opens it for the form.
			If parmRequest.ContentLength > 0 Then parmRequest.InputStream.Position = 0

			result = ProcessRequest()
		Finally
			m_globs.CleanupVariables()
		End Try

		m_globs.SetHTTPToNoCaching()
		If result.Type = JTokenType.String Then Return result.ToString()
		parmResponse.ContentType = "application/json"
		Return result.ToString(Formatting.None)
	End Function

End Class
