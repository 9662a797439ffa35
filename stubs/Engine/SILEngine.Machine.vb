' STAND-IN (part of the engine stand-in, see SILEngine.vb): the audit log list and the mailbox
' members behind machine.aspx's loglistnewitems and mailbox transactions (log and folders tables).
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    ''' <summary>
    ''' The audit log rows after the given row ID (or since the given date), of the caller's
    ''' organisation (every organisation's for a system administrator), oldest first, 1000 at most.
    ''' </summary>
    Public Function LogListNewItems(since As String) As String
      Dim user As SILUser = siGlobs.objUser
      If user.Permission < 30 Then
        SetError(2020, "Only administrators may read the audit log.")
        Return ""
      End If
      Dim sql As String = "SELECT ID, LogTime, Action, InstID, Username, IPAddress, Error, Interface, Message FROM log WHERE (@p0>=40 OR InstID=@p1)"
      If IsNumeric(since) Then
        sql &= " AND ID>@p2"
      ElseIf IsDate(since) Then
        sql &= " AND LogTime>@p3"
      End If
      Dim rows As DataTable = siGlobs.objWrap.Query(sql & " ORDER BY ID LIMIT 1000", user.Permission, user.InstID, Val(since), If(IsDate(since), CDate(since), Date.MinValue))
      Return UserEngine.TableXml(rows, "LogItems", "LogItem")
    End Function

    Private Function Mailbox(folderID As String) As SILFolder
      Dim folder As SILFolder = folderEngine.FolderByID(folderID)
      If folder Is Nothing OrElse Not folder.IsMailbox Then
        SetError(2850, siGlobs.objI11N.GetMsg(60041, folderID))
        Return Nothing
      End If
      Return folder
    End Function

    ''' <summary>Deletes a mailbox of the caller's (or, for an administrator, anyone's in the organisation), with what it holds.</summary>
    Public Function MailboxDelete(folderID As String, b1 As Boolean, b2 As Boolean, s As String, b3 As Boolean, x As Object, y As Object) As Boolean
      Dim folder As SILFolder = Mailbox(folderID)
      If folder Is Nothing Then Return False
      If Not siGlobs.objUser.IsCurrentUser(folder.Owner) AndAlso siGlobs.objUser.Permission < 30 Then
        SetError(2020, siGlobs.objI11N.GetMsg(60009))
        Return False
      End If
      If folder.SystemType = 1 Then
        SetError(2020, siGlobs.objI11N.GetMsg(60009))
        Return False
      End If
      Return folderEngine.FolderDelete(folder.ID, "", True, Nothing, Nothing, True)
    End Function

    ''' <summary>The user's mailboxes; the system ones (Inbox, Sent, Drafts...) only with includeSystem.</summary>
    Public Function MailboxListXMLForUser(username As String, b As Boolean, includeSystem As Boolean) As String
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT ID, Name, FolderPath, SystemType FROM folders WHERE InstID=@p0 AND Owner=@p1 AND FolderType=@p2" & If(includeSystem, "", " AND SystemType=0") & " ORDER BY SystemType DESC, Name",
                                                    siGlobs.objUser.InstID, If(username, ""), SILFolder.TypeMailbox)
      Return UserEngine.TableXml(rows, "Mailboxes", "Mailbox")
    End Function

  End Class

End Namespace
