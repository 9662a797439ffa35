Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ' The user's members for the guest page (guestaccess.aspx).
  Partial Public Class SILUser

    ''' <summary>
    ''' Whether guests may use this node (setting GuestAccessAtHost, "1" unless set to "0").
    ''' False only when they may not; ErrorDescription then says why.
    ''' </summary>
    Public Function IsGuestAllowedAtHost() As Boolean
      If SystemSettings.GetSetting("GuestAccessAtHost", "1") <> "0" Then Return True
      ErrorCode = 2976
      ErrorDescription = siGlobs.objI11N.GetMsg(29010)
      Return False
    End Function

    ''' <summary>The browser runs the pages' script: it set the JavascriptTest cookie to 1 or 2.</summary>
    Public ReadOnly Property JavascriptEnabled As Boolean
      Get
        If siGlobs.MyRequest Is Nothing OrElse siGlobs.MyRequest.Cookies("JavascriptTest") Is Nothing Then Return False
        Dim value As String = siGlobs.MyRequest.Cookies("JavascriptTest").Value
        Return value = "1" OrElse value = "2"
      End Get
    End Property

  End Class

End Namespace
