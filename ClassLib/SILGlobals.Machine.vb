Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The variables of a machine.aspx request (a client program's transaction).</summary>
  Partial Public Class SILGlobals

    ''' <summary>The client program's brand as it names itself for its licence (field AgentBrand).</summary>
    Public LicAgentBrand As String = ""
    ''' <summary>The end user's address, sent by a trusted caller (the FTP or SSH server) as IPAddress.</summary>
    Public IPAddressExplicitFromUser As String = ""
    ''' <summary>The challenge of a key or certificate check, sent back to sign on without a password.</summary>
    Public Challenge As String = ""
    ''' <summary>The code of a password change confirmation the user signs on with.</summary>
    Public PasswordChangeCode As String = ""
    ''' <summary>"1": failed sign-ons over plain FTP are audited.</summary>
    Public LogInsecureFTPFailedSignons As String = SystemSettings.GetSetting("LogInsecureFTPFailedSignons", "0")

    ''' <summary>
    ''' The request's variables and, for a client program, its agent: AgentBrand and AgentVersion
    ''' fields when sent (else the browser), the end user's IPAddress, the Challenge and the
    ''' PasswordChangeCode (the field, else the one the session keeps).
    ''' </summary>
    Public Sub GetIncomingMachineVariables()
      GetIncomingVariables(False)
      LicAgentBrand = RequestValue("AgentBrand")
      If LicAgentBrand <> "" Then
        AgentBrand = LicAgentBrand
        AgentVersion = RequestValue("AgentVersion")
      End If
      IPAddressExplicitFromUser = RequestValue("IPAddress")
      Challenge = RequestValue("Challenge")
      PasswordChangeCode = RequestValue("PasswordChangeCode")
      If PasswordChangeCode = "" AndAlso objSession IsNot Nothing Then PasswordChangeCode = objSession.GetValue("MyPasswordChangeCode")
    End Sub

    ''' <summary>
    ''' The interface the request came in on: the program's web API under /api/, the file
    ''' transfer servers and programs (FTP, SSH, ISAPI, Outlook, transfer clients) and the
    ''' enterprise servers (Central, Automation) by their agent brand, else the web.
    ''' </summary>
    Public Function InterfaceType() As SILSessionStub.DMZ_Interfaces
      If MyRequest IsNot Nothing AndAlso MyRequest.Path.ToLower().Contains("/api/") Then Return SILSessionStub.DMZ_Interfaces.WebApi
      If ListUtility.InList(LicAgentBrand, "ValvoVex Central", "ValvoVex Automation") Then Return SILSessionStub.DMZ_Interfaces.DMZ_Interface_EnterpriseServer
      If ListUtility.InList(LicAgentBrand, "ValvoVex DMZ FTP", "ValvoVex DMZ SSH FTP", "ValvoVex DMZ SSH", "ValvoVex ISAPI", "Outlook Plug-in", "ValvoVex Xfer Win", "ValvoVex Xfer Java", "ValvoVex Sync") Then
        Return SILSessionStub.DMZ_Interfaces.DMZ_Interface_FileTransfer
      End If
      Return SILSessionStub.DMZ_Interfaces.DMZ_Interface_Web
    End Function

  End Class

  ''' <summary>The kinds of session the program serves.</summary>
  Public Class SILSessionStub
    Public Enum DMZ_Interfaces
      DMZ_Interface_Web = 1
      DMZ_Interface_FileTransfer = 2
      DMZ_Interface_EnterpriseServer = 3
      DMZ_Interface_AdminWebAPI = 4
      WebApi = 5
    End Enum
  End Class

End Namespace
