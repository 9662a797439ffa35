' STAND-IN for the product's system sub-engine (objEngine.sysEngine), which is not part of this
' code. Its licence checks stand in for the product's licence and always refuse: there is no key.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_sysEngine As SysEngine
    Public ReadOnly Property sysEngine As SysEngine
      Get
        If m_sysEngine Is Nothing Then m_sysEngine = New SysEngine(Me, siGlobs)
        Return m_sysEngine
      End Get
    End Property
  End Class

  Partial Public Class SysEngine
    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    ''' <summary>The licence status for a client agent brand: never licensed.</summary>
    Public Function SysCheckLicense(agentBrand As String) As String
      Parent.ErrorCode = 3400
      Parent.ErrorDescription = SILUtility.LicenceRefusal
      siGlobs.objDebug.Log(20, "SysCheckLicense: refused for agent '" & agentBrand & "': " & SILUtility.LicenceRefusal)
      Return "False"
    End Function

    ''' <summary>The gateway's licence status as an XML fragment: never licensed.</summary>
    Public Function SysCheckLicenseGw() As String
      siGlobs.objDebug.Log(20, "SysCheckLicenseGw: refused: " & SILUtility.LicenceRefusal)
      Return SILUtility.MakeTag("Licensed", "0") & SILUtility.MakeTag("Reason", SILUtility.XHTMLClean(SILUtility.LicenceRefusal, True))
    End Function

  End Class

End Namespace
