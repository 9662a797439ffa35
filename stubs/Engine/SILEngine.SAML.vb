' STAND-IN for the back-end engine's SAML state (part of SILEngine, see SILEngine.vb): the IDs of
' requests sent to identity providers and still awaiting an answer (samlmessagerefs), and the
' sessions signed on through SAML (samlsessions).
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    ''' <summary>Keeps a sent request's ID until expires (DateTime.MinValue: for an hour).</summary>
    Public Sub SAMLSaveMessageReference(messageID As String, refType As SAMLMessageReferenceTypes, expires As DateTime)
      If expires = DateTime.MinValue Then expires = DateTime.Now.AddHours(1)
      siGlobs.objWrap.Execute("DELETE FROM samlmessagerefs WHERE Expires<NOW()")
      siGlobs.objWrap.Execute("INSERT INTO samlmessagerefs (MessageID, RefType, Expires) VALUES (@p0, @p1, @p2)", messageID, CInt(refType), expires)
    End Sub

    ''' <summary>Whether a request with the ID awaits an answer (an unexpired one only when unexpiredOnly).</summary>
    Public Function SAMLMessageReferenceExists(messageID As String, refType As SAMLMessageReferenceTypes, unexpiredOnly As Boolean) As Boolean
      Return CInt(siGlobs.objWrap.Scalar("SELECT COUNT(*) FROM samlmessagerefs WHERE MessageID=@p0 AND RefType=@p1 AND (@p2=0 OR Expires>=NOW())",
                                         messageID, CInt(refType), If(unexpiredOnly, 1, 0))) > 0
    End Function

    Public Sub SAMLDeleteMessageReference(messageID As String, refType As SAMLMessageReferenceTypes)
      siGlobs.objWrap.Execute("DELETE FROM samlmessagerefs WHERE MessageID=@p0 AND RefType=@p1", messageID, CInt(refType))
    End Sub

    ''' <summary>The live sessions the identity provider signed on with the NameID, limited to the session indexes when any are given.</summary>
    Public Function SAMLFindSAMLSessions(idpID As String, nameID As String, sessionIndexes As List(Of String)) As IEnumerable(Of String)
      Dim found As New List(Of String)
      For Each row As DataRow In siGlobs.objWrap.Query("SELECT s.SessionID, s.SessionIndex FROM samlsessions s JOIN usersessions u ON u.SessionID=s.SessionID " &
                                                       "WHERE s.IdPID=@p0 AND s.NameID=@p1", CInt(idpID), nameID).Rows
        If sessionIndexes.Count = 0 OrElse sessionIndexes.Contains(CStr(row("SessionIndex"))) Then found.Add(CStr(row("SessionID")))
      Next
      Return found
    End Function

  End Class

End Namespace
