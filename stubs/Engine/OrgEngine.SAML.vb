' STAND-IN for the organisation sub-engine's SAML configuration (see OrgEngine.vb): the current
' organisation's service provider and identity providers (samlentities), their endpoints
' (samlendpoints) and certificates (samlcerts).
Imports System.Security.Cryptography.X509Certificates
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class OrgEngine

    ''' <summary>The organisation's service provider (when includeSP) and identity providers, the enabled ones only when enabledOnly.</summary>
    Public Function InstGetSAMLEntities(includeSP As Boolean, enabledOnly As Boolean) As List(Of EntityInformation)
      Dim entities As New List(Of EntityInformation)
      For Each row As DataRow In Wrap.Query("SELECT * FROM samlentities WHERE InstID=@p0 ORDER BY ID", siGlobs.objUser.InstID).Rows
        If enabledOnly AndAlso CInt(row("Enabled")) = 0 Then Continue For
        Dim isSP As Boolean = CInt(row("EntityType")) = 0
        If isSP AndAlso Not includeSP Then Continue For
        entities.Add(LoadSAMLEntity(If(isSP, CType(New SPInformation(), EntityInformation), New IdPInformation()), row))
      Next
      Return entities
    End Function

    Public Function InstGetSAMLSP() As SPInformation
      Return InstGetSAMLEntities(True, True).OfType(Of SPInformation)().FirstOrDefault()
    End Function

    Public Function InstGetSAMLIdP(idpID As String) As IdPInformation
      Return InstGetSAMLEntities(False, True).OfType(Of IdPInformation)().FirstOrDefault(Function(idp) idp.DatabaseID = idpID)
    End Function

    Public Function InstGetSAMLIdPByEntityID(entityID As String) As IdPInformation
      Return InstGetSAMLEntities(False, True).OfType(Of IdPInformation)().FirstOrDefault(Function(idp) idp.EntityID = entityID)
    End Function

    Private Function LoadSAMLEntity(entity As EntityInformation, row As DataRow) As EntityInformation
      entity.DatabaseID = CStr(row("ID"))
      entity.EntityID = CStr(row("EntityID"))
      entity.Name = CStr(row("Name"))
      For Each cert As DataRow In Wrap.Query("SELECT * FROM samlcerts WHERE EntityRowID=@p0 ORDER BY ID", row("ID")).Rows
        Dim info As New CertificateInformation With {
          .Cert = New X509Certificate2(Convert.FromBase64String(CStr(cert("CertData"))), "", X509KeyStorageFlags.Exportable),
          .Enabled = CInt(cert("Enabled")) <> 0}
        If CInt(cert("CertUse")) = 2 Then entity.EncryptionCertificates.Add(info) Else entity.SigningCertificates.Add(info)
      Next
      Dim idp As IdPInformation = TryCast(entity, IdPInformation)
      If idp IsNot Nothing Then
        For Each endpoint As DataRow In Wrap.Query("SELECT * FROM samlendpoints WHERE EntityRowID=@p0 ORDER BY ID", row("ID")).Rows
          Dim info As New EndpointInformation With {.EndPoint = CStr(endpoint("URL")), .Binding = CType(CInt(endpoint("Binding")), BindingTypes), .Enabled = CInt(endpoint("Enabled")) <> 0}
          If CInt(endpoint("Service")) = 2 Then idp.SingleLogoutEndpoints.Add(info) Else idp.SingleSignonEndpoints.Add(info)
        Next
      End If
      Return entity
    End Function

  End Class

End Namespace
