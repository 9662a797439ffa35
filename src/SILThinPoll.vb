Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' ThinPoll.aspx: a light page a signed-on session polls for the counts of its new packages and
''' new files (thinpoll.xsl). Without a signed-on session the body is empty.
''' </summary>
Public Class SILThinPoll
  Public HTML As String = ""

  Public Sub New(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmPage As Page)
    Dim siGlobs As New SILGlobals()
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)
    siGlobs.InitVariables(True)
    siGlobs.GetIncomingVariables(False)
    Try
      If SILFilesPage.SignOnFromSession(siGlobs) Then
        HTML = siGlobs.objUtility.XMerge(SILUtility.MakeTag("root",
          SILUtility.MakeTag("Username", SILUtility.XHTMLClean(siGlobs.objUser.Username, True)),
          SILUtility.MakeTag("NewMsgsCount", siGlobs.objEngine.msgEngine.MsgCountNew()),
          SILUtility.MakeTag("NewFilesCount", siGlobs.objEngine.fileEngine.FileCountNew())), "thinpoll.xsl")
      End If
    Finally
      siGlobs.CleanupVariables()
    End Try
    siGlobs.SetHTTPToNoCaching()
  End Sub

End Class
