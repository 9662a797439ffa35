Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The package a guest works with: loaded from a guestfileaccess row by its access code and kept
  ''' in the session between the guest's requests.
  ''' </summary>
  Public Class SILGuestPackageInfo

    Private ReadOnly siGlobs As SILGlobals

    Public InstID As String = ""
    Public AccessCode As String = ""
    Public ValidationCode As String = ""
    Public EmailAddr As String = ""
    Public PkgID As String = "0"
    Public SelfProvisionedRecips As String = ""
    Public IsSelfProvisioned As Boolean = False

    Private Shared ReadOnly Fields As String() = {"InstID", "AccessCode", "ValidationCode", "EmailAddr", "PkgID", "SelfProvisionedRecips", "IsSelfProvisioned"}

    Public Sub New(globals As SILGlobals)
      siGlobs = globals
    End Sub

    ''' <summary>Fills the fields from the guestfileaccess row of the code; False when there is none.</summary>
    Public Function LoadPackageInfoFromAccessCode(code As String) As Boolean
      If String.IsNullOrEmpty(code) Then Return False
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT * FROM guestfileaccess WHERE AccessCode=@p0", code)
      If rows.Rows.Count = 0 Then Return False
      Dim row As SILDictionary(Of String, String) = SILDBWrap.RowToDictionary(rows.Rows(0))
      InstID = row("InstID")
      AccessCode = row("AccessCode")
      ValidationCode = row("ValidationCode")
      EmailAddr = row("EmailAddr")
      PkgID = row("PkgID")
      SelfProvisionedRecips = row("SelfProvisionedRecips")
      IsSelfProvisioned = row("SelfProvisioned") = "1"
      Return True
    End Function

    Public Sub CopyFromPackageInfo(other As SILGuestPackageInfo)
      InstID = other.InstID
      AccessCode = other.AccessCode
      ValidationCode = other.ValidationCode
      EmailAddr = other.EmailAddr
      PkgID = other.PkgID
      SelfProvisionedRecips = other.SelfProvisionedRecips
      IsSelfProvisioned = other.IsSelfProvisioned
    End Sub

    Public Sub SaveToSession()
      For Each name As String In Fields
        siGlobs.objSession.SetValue("GuestPkg_" & name, CStr(CallByName(Me, name, CallType.Get)))
      Next
    End Sub

    ''' <summary>Takes the fields kept by SaveToSession; a session without them leaves the defaults.</summary>
    Public Sub LoadFromSession()
      If siGlobs.objSession.GetValue("GuestPkg_PkgID") = "" Then Return
      InstID = siGlobs.objSession.GetValue("GuestPkg_InstID")
      AccessCode = siGlobs.objSession.GetValue("GuestPkg_AccessCode")
      ValidationCode = siGlobs.objSession.GetValue("GuestPkg_ValidationCode")
      EmailAddr = siGlobs.objSession.GetValue("GuestPkg_EmailAddr")
      PkgID = siGlobs.objSession.GetValue("GuestPkg_PkgID")
      SelfProvisionedRecips = siGlobs.objSession.GetValue("GuestPkg_SelfProvisionedRecips")
      IsSelfProvisioned = CBool(siGlobs.objSession.GetValue("GuestPkg_IsSelfProvisioned"))
    End Sub

    ''' <summary>The package as XML for the machine interface (the validation code stays out).</summary>
    Public Function ToXMLString() As String
      Return SILUtility.MakeTag("GuestPackage",
        SILUtility.MakeTag("PkgID", PkgID),
        SILUtility.MakeTag("AccessCode", SILUtility.XHTMLClean(AccessCode)),
        SILUtility.MakeTag("EmailAddr", SILUtility.XHTMLClean(EmailAddr)),
        SILUtility.MakeTag("InstID", InstID),
        SILUtility.MakeTag("IsSelfProvisioned", SILUtility.BoolToStr(IsSelfProvisioned)),
        SILUtility.MakeTag("SelfProvisionedRecips", SILUtility.XHTMLClean(SelfProvisionedRecips)))
    End Function

  End Class

End Namespace
