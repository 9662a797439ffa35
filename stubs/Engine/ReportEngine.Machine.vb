' STAND-IN (part of the report engine stand-in, see ReportEngine.vb): the custom report a client
' program runs and sends; sending is recorded in the notifications table, not mailed.
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class ReportEngine

    ''' <summary>
    ''' Runs the organisation's whole audit log report in the format asked for (csv, xml, html,
    ''' xhtml) and, unless sendOptions is "0", records it as sent with the subject and message to the
    ''' addresses (to, more and cc: comma or semicolon lists). Gives the report's text.
    ''' </summary>
    Public Function ReportRunCustom(toAddresses As String, moreAddresses As String, ccAddresses As String, subject As String,
                                    message As String, format As String, sendOptions As String) As String
      Dim outputFormat As Reports.ReportBase.ReportOutputFormats
      If Not [Enum].TryParse(If(format, ""), True, outputFormat) Then outputFormat = Reports.ReportBase.ReportOutputFormats.csv
      Dim id As Long = siGlobs.objWrap.Insert("INSERT INTO reports (InstID, Name, Format, Actions, Days) VALUES (@p0, 'Custom report', @p1, '', 0)", siGlobs.objUser.InstID, outputFormat.ToString())
      Dim report As String
      Try
        report = ReportRun(CStr(id), outputFormat)
      Finally
        siGlobs.objWrap.Execute("DELETE FROM reports WHERE ID=@p0", id)
      End Try
      If Parent.ErrorCode <> 0 OrElse sendOptions = "0" Then Return report
      For Each address As String In String.Join(",", {toAddresses, moreAddresses, ccAddresses}).Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If SILUtility.isValidEmail(address.Trim(), False) Then
          siGlobs.objWrap.Execute("INSERT INTO notifications (PkgID, Email, Subject, Body) VALUES (0, @p0, @p1, @p2)", address.Trim(), If(subject, ""), If(message, "") & vbCrLf & vbCrLf & report)
        End If
      Next
      Return report
    End Function

  End Class

End Namespace
