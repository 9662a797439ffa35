' STAND-IN for the product's back-end engine (see SILEngine.vb): the wizard (transfer plug-in)
' fragments of the guest page.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    ''' <summary>Which wizards this browser may use, as &lt;Wizards&gt;.</summary>
    Public Function GetWizardXML() As String
      Return SILUtility.MakeTag("Wizards",
        SILUtility.MakeTag("ActiveX", SILUtility.BoolToStr(siGlobs.objUtility.WizardAvailableActiveX())),
        SILUtility.MakeTag("Java", SILUtility.BoolToStr(siGlobs.objUtility.WizardAvailableJava())))
    End Function

    Public Function GetJSWizardEnabledXML() As String
      Return SILUtility.MakeTag("JSWizardEnabled", SILUtility.BoolToStr(siGlobs.objUtility.WizardAvailableJS()))
    End Function

    ''' <summary>Whether the page should offer the wizard's install page first, as &lt;WizardStatus&gt;.</summary>
    Public Function GetWizardStatusXML(forUpload As Boolean, forGuest As Boolean) As String
      Return SILUtility.MakeTag("WizardStatus", SILUtility.MakeTag("OfferInstall", SILUtility.BoolToStr(siGlobs.objUtility.ShouldSendToWizInitial(forGuest))))
    End Function

  End Class

End Namespace
