Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILUser

    ''' <summary>Acts as the program itself within the organisation (an organisation administrator's rights), e.g. to end sessions for a SAML logout.</summary>
    Public Sub ActAsAutomation(instID As Integer, mustExist As Boolean)
      ClearUser("Automation", 30)
      Me.InstID = instID
      GetInstInfo(instID, mustExist)
    End Sub

  End Class

End Namespace
