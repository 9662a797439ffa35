' STAND-IN for the product's back-end engine's file engine (see FileEngine.vb): the new ID the
' guest page gives a package being composed (its attachments' TempPkgID).
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class FileEngine

    ''' <summary>A new random numeric ID.</summary>
    Public Function FileMakeNewID() As String
      Return CStr(siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue - 1) + 1)
    End Function

  End Class

End Namespace
