Imports ValvoVex.DMZ.ClassLib

''' <summary>What the file pages (DownloadFile, machine2, ThinPoll) share.</summary>
Friend Class SILFilesPage

  ''' <summary>Makes objUser the registered user signed on in this session; False when there is none.</summary>
  Friend Shared Function SignOnFromSession(siGlobs As SILGlobals) As Boolean
    Dim instID As String = ""
    Dim accessCode As String = ""
    Dim username As String = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, instID, accessCode)
    If username = "" OrElse username = "Anonymous" OrElse username = "Guest" Then Return False
    Return siGlobs.objUser.fillInfo(username, False, "", False) = 40
  End Function

End Class
