' STAND-IN for the product's back-end message engine (SILEngine.msgEngine): the count of new
' packages that ThinPoll.aspx and machine.aspx's usergetnewcounts show.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class MsgEngine

    ''' <summary>How many packages sent to the current user it has not viewed yet (and not recalled).</summary>
    Public Function MsgCountNew() As Integer
      Return CInt(Wrap.Scalar("SELECT COUNT(DISTINCT r.PkgID) FROM recipients r JOIN packages p ON p.ID=r.PkgID WHERE r.Username=@p0 AND r.Viewed=0 AND p.Recalled=0", siGlobs.objUser.Username))
    End Function

  End Class

End Namespace
