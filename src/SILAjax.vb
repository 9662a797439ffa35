' Answers an AJAX request on the shared m_globs state and returns a JSON token. A request to
' /csp-report has its body read and the properties of its "csp-report" object logged, then gets an
' empty string. Any other request is routed by its lowercased transaction name: one name lists a
' user's address book and another returns wizard metadata. Any other name gets an empty string.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports Newtonsoft.Json.Linq


Partial Public Class SILAjax

	Private m_globs As SILGlobals

	Private Function ProcessRequest() As JToken
		Dim result As JToken

		' The path is lowercased first, so "/CSP-Report" also matches.
		If (m_globs.MyRequest.PathInfo.ToLower() = "/csp-report") Then
			m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "CSP length: " + m_globs.MyRequest.ContentLength.ToString())

			Dim jsonRequest As String = ""
			Try
				If (m_globs.MyRequest.ContentLength > 0) Then
					Dim sr As System.IO.StreamReader
					sr = New System.IO.StreamReader(m_globs.MyRequest.GetBufferedInputStream())
					jsonRequest = sr.ReadToEnd()
					m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "csp-report: " + jsonRequest)
					' If the body is malformed JSON or has no "csp-report" key, the parse or
					' Properties() fails and the catch only logs it, so the reply is still an
					' empty string.
					Dim jProperties As JObject = JObject.Parse(jsonRequest)("csp-report")
					For Each p As JProperty In jProperties.Properties()
						m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "CSP-property: " + p.Name + " " + p.Value.ToString())
					Next
				End If
			Catch ex As Exception
				m_globs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Exception caught parsing JSON: " + ex.Message)
			End Try

			result = New JValue(String.Empty)
		Else
			Select Case m_globs.Transaction.ToLower()
				Case "useraddressbooklist"

					' An empty Arg01 lists the requesting user's own address book.
					Dim userToList As String = IIf(m_globs.Arg01 = "", m_globs.objUser.Username, m_globs.Arg01)

					' Without "sendas" rights on the target user, the reply is an empty string,
					' not an empty array.
					If Not m_globs.objUser.MayXUser(userToList, m_globs.objUser.InstID, "sendas", 10) Then
						result = New JValue(String.Empty)
						Exit Select
					End If

					Dim alJson As JToken = New JArray()

					Dim uniqueFullNames As SILDictionary(Of String, String) = Nothing
					' When IntToBool returns True, the dictionary stays Nothing, so no row below
					' ever gets a login name.
					If Not SILUtility.IntToBool(m_globs.objUser.InstRequireUniqueFullNames) Then
						uniqueFullNames = New SILDictionary(Of String, String)(String.Empty)
					End If

					Dim alistUsers As List(Of SILDictionary(Of String, String))
					alistUsers = m_globs.objEngine.userEngine.UserListUserAddressBook(userToList, "", "Name", "asc", uniqueFullNames)
					For Each row As SILDictionary(Of String, String) In alistUsers
						' Add a login name, if this is a regular user with a unique full name.
						Dim loginName As String = String.Empty
						' The name is lowercased before the lookup, and rows of type "unreg" never
						' get a login name.
						If row("Type") <> "unreg" AndAlso uniqueFullNames IsNot Nothing AndAlso uniqueFullNames.ContainsKey(row("Name").ToLower()) Then
							loginName = row("LoginName")
						End If
						alJson.Add(New JObject(
							New JProperty("type", row("Type")),
							New JProperty("id", row("ID")),
							New JProperty("fullname", row("Name")),
							New JProperty("email", row("Email")),
							New JProperty("loginname", loginName)))
					Next

					result = alJson
				Case "wizardmetadata"
					Dim wizardMetadataService = CreateWizardMetadataService(m_globs.objEngine, m_globs.objUser)
					result = JToken.FromObject(wizardMetadataService.GetWizardMetadata(m_globs.objUser.Username))
				Case Else
					result = New JValue(String.Empty)
			End Select
		End If

		Return result
	End Function

   ''' <summary>
   ''' Each call builds a new service over DAOs for the given user and engine.
   ''' </summary>
   Private Function CreateWizardMetadataService(ByVal objEngine As SILEngine, ByVal objUser As SILUser) As IWizardMetadataService
		Dim silUserUserInfoDAO = New SilUserUserInfoDAO(objUser)
		Dim foldersDao As IFoldersDAO = New SilEngineFoldersDAO(objEngine)
		Return New WizardMetadataService(silUserUserInfoDAO, foldersDao)
	End Function
End Class
