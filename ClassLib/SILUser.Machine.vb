Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>What machine.aspx's checks and replies read of the user.</summary>
  Partial Public Class SILUser

    ''' <summary>
    ''' Whether the user may sign on through an interface: 1 web, 2 plain FTP, 3 secure FTP,
    ''' 4 SSH, 5 the admin web API; bit N of users.AllowedInterfaces allows interface N.
    ''' </summary>
    Public Function IsAllowedFromInterface(interfaceCode As Integer) As Boolean
      If Username = "" Then Return False
      Dim allowed As Object = siGlobs.objWrap.Scalar("SELECT AllowedInterfaces FROM users WHERE Username=@p0", Username)
      Return allowed IsNot Nothing AndAlso SILUtility.BitIsSet(CInt(allowed), interfaceCode)
    End Function

    ''' <summary>A system administrator (permission 40 and up).</summary>
    Public ReadOnly Property SysAdmin As Boolean
      Get
        Return Permission >= 40
      End Get
    End Property

    ''' <summary>
    ''' The signed-on user for a client program: the identity, with the organisation's settings
    ''' (withOrg), the user's groups (withGroups) and home folder (withHome).
    ''' </summary>
    Public Function ReturnUserInfoXML(withOrg As Boolean, withGroups As Boolean, withHome As Boolean) As String
      Dim xml As New Text.StringBuilder(XMLIdentity(""))
      SILUtility.MakeTag(xml, "MustChangePassword", MustChangePassword)
      If withOrg Then
        SILUtility.MakeTag(xml, "Org", SILUtility.MakeTag("ID", InstID), SILUtility.MakeTag("Name", SILUtility.XHTMLClean(InstName)),
                           SILUtility.MakeTag("PassLength", InstPassLength), SILUtility.MakeTag("PassStrength", InstPassStrength))
      End If
      If withGroups AndAlso Not IsGuest() Then xml.Append(siGlobs.objEngine.userEngine.UserListMemberGroupsXml(Username, True))
      If withHome AndAlso Not IsGuest() Then SILUtility.MakeTag(xml, "HomeFolder", SILUtility.XHTMLClean(siGlobs.objEngine.userEngine.UserGetHomeFolder(Username)))
      Return xml.ToString()
    End Function

  End Class

End Namespace
