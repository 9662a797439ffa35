' STAND-IN (part of the message engine stand-in, see MsgEngine.vb): the guest access code a client
' program signs a guest on with, looked up by the guest's e-mail address and the package.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class MsgEngine

    ''' <summary>The guest's access code to the package (its ID); "" when the guest has none.</summary>
    Public Function MsgGetGuestAccessCodeFromEmailMsgID(email As String, msgID As String) As String
      If Not IsNumeric(msgID) Then Return ""
      Return CStr(If(siGlobs.objWrap.Scalar("SELECT AccessCode FROM guestfileaccess WHERE EmailAddr=@p0 AND PkgID=@p1 ORDER BY ID LIMIT 1", If(email, ""), CInt(msgID)), ""))
    End Function

  End Class

End Namespace
