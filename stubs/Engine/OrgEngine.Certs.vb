' STAND-IN for the product's organisation engine (objEngine.orgEngine): the certificates an
' organisation keeps (SAML service-provider signing and encryption certificates and others), read
' from the instcerts table (base64 of the certificate, with its key as PKCS#12 where it has one).
Imports System.Security.Cryptography.X509Certificates

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class OrgEngine

    ''' <summary>
    ''' The certificate whose hash ID is given, if it belongs to the current user's organisation (any
    ''' for a system administrator); certType tells its use (10 SP signing, 11 SP encryption).
    ''' Nothing and the engine's error when there is none.
    ''' </summary>
    Public Function InstGetEntireCert(certHashID As String, ByRef certType As Integer) As X509Certificate2
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT CertType, CertData FROM instcerts WHERE HashID=@p0 AND (InstID=@p1 OR @p2>=40)", If(certHashID, ""), siGlobs.objUser.InstID, siGlobs.objUser.Permission)
      If rows.Rows.Count = 0 Then
        Parent.ErrorCode = 2850
        Parent.ErrorDescription = "Unable to locate certificate '" & certHashID & "'"
        Return Nothing
      End If
      certType = CInt(rows.Rows(0)("CertType"))
      Return New X509Certificate2(Convert.FromBase64String(CStr(rows.Rows(0)("CertData"))), "", X509KeyStorageFlags.Exportable)
    End Function

  End Class

End Namespace
