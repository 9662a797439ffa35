' STAND-IN for the back-end engine's audit log (part of SILEngine, see SILEngine.vb): each call
' writes one row of the log table.
Imports ValvoVex.DMZ.Core

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine

    ''' <summary>
    ''' An audit row with its error code: the action, organisation, user, folder, file, client IP,
    ''' error code, interface (p12), message (p16) and transfer size (p20); the other values are
    ''' kept in Details.
    ''' </summary>
    Public Sub LogAuditLong(action As [Enum], instID As String, username As String, folderID As String, folderPath As String, fileID As String,
                            p7 As String, p8 As String, p9 As String, ipAddress As String, errorCode As Integer, p12 As String,
                            p13 As String, p14 As String, p15 As String, message As String, p17 As String, p18 As String, p19 As String,
                            p20 As Double, p21 As String, p22 As String, p23 As String, p24 As String)
      WriteAuditRow(action, instID, username, folderID, folderPath, fileID, p7, ipAddress, errorCode, p12, message, p20,
                    {p8, p9, p13, p14, p15, p17, p18, p19, p21, p22, p23, p24})
    End Sub

    ''' <summary>An audit row of the current user (objUser) with no error.</summary>
    Public Sub LogAuditNormal(action As [Enum], folderID As String, folderPath As String, fileID As String, fileName As String,
                              p6 As String, p7 As String, p8 As String, p9 As String, p10 As String, p11 As String, p12 As String,
                              p13 As Integer, folder2ID As String, folder2Path As String)
      Dim user As SILUser = siGlobs.objUser
      WriteAuditRow(action, CStr(user.InstID), user.Username, folderID, folderPath, fileID, fileName, user.IPAddress, 0, "", "", 0,
                    {p6, p7, p8, p9, p10, p11, p12, If(p13 = 0, "", CStr(p13)), folder2ID, folder2Path})
    End Sub

    Private Sub WriteAuditRow(action As [Enum], instID As String, username As String, folderID As String, folderPath As String, fileID As String,
                              fileName As String, ipAddress As String, errorCode As Integer, iface As String, message As String, xferSize As Double,
                              others As String())
      Dim details As String = String.Join("; ", others.Where(Function(s) Not String.IsNullOrEmpty(s)))
      siGlobs.objWrap.Execute("INSERT INTO log (LogTime, Action, InstID, Username, FolderID, FolderPath, FileID, FileName, IPAddress, Error, Interface, Message, XferSize, Details) " &
                              "VALUES (NOW(), @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                              AuditLogActions.GetActionString(action), CInt(Val(instID)), If(username, ""), If(folderID, ""), If(folderPath, ""),
                              If(fileID, ""), If(fileName, ""), If(ipAddress, ""), errorCode, If(iface, ""), If(message, ""), xferSize, details)
    End Sub

  End Class

End Namespace
