' Builds fresh globals from the web request, response, session and application state, then passes
' control to the parameterless MachineMain.
Imports ValvoVex.DMZ.ClassLib
Imports System.Web ' for HttpRequest and HttpResponse
Imports System.Web.SessionState ' for HttpSessionState

Partial Public Class SILMachine

  Public Sub MachineMain(ByRef parmRequest As HttpRequest _
    , ByRef parmResponse As HttpResponse _
    , ByRef parmSession As HttpSessionState _
    , ByRef parmApplicationState As HttpApplicationState
  )
    ' Each call replaces siGlobs and initialises it before the parameterless MachineMain runs, so
    ' that run sees only this request's state.
    siGlobs = New SILGlobals()
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
    MachineMain()
  End Sub

End Class
