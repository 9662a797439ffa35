' STAND-IN for the product's report engine (objEngine.reportEngine) and its ValvoVex.DMZ.Reports
' output formats. A report is a row of the reports table (an organisation's name, output format,
' audit actions and number of days); running it lists the matching rows of the audit log table.
Imports ValvoVex.DMZ.ClassLib

Namespace ValvoVex.DMZ.Reports

  Public Class ReportBase
    Public Enum ReportOutputFormats
      csv = 0
      xml = 1
      html = 2
      xhtml = 3
    End Enum
  End Class

End Namespace

Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_reportEngine As ReportEngine
    Public ReadOnly Property reportEngine As ReportEngine
      Get
        If m_reportEngine Is Nothing Then m_reportEngine = New ReportEngine(Me, siGlobs)
        Return m_reportEngine
      End Get
    End Property
  End Class

  Partial Public Class ReportEngine

    Inherits SubEngine

    Private Shared ReadOnly Columns As String() = {"LogTime", "Username", "Action", "Error", "XferSize", "InstID"}

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    ''' <summary>The report's row, if the current user's organisation owns it (any for a system administrator).</summary>
    Private Function FindReport(report As String) As DataRow
      Parent.ErrorCode = 0
      Parent.ErrorDescription = ""
      Dim id As String = If(IsNumeric(report), report, ReportNameToID(report))
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT * FROM reports WHERE ID=@p0 AND (InstID=@p1 OR @p2>=40)", CLng(id), siGlobs.objUser.InstID, siGlobs.objUser.Permission)
      If rows.Rows.Count = 0 Then
        Parent.ErrorCode = 2850
        Parent.ErrorDescription = "Unable to locate report '" & report & "'"
        Return Nothing
      End If
      Return rows.Rows(0)
    End Function

    ''' <summary>The ID of the organisation's report of that name, "0" when there is none.</summary>
    Public Function ReportNameToID(name As String) As String
      Dim id As Object = siGlobs.objWrap.Scalar("SELECT ID FROM reports WHERE Name=@p0 AND InstID=@p1", name, siGlobs.objUser.InstID)
      Return If(id Is Nothing, "0", CStr(id))
    End Function

    ''' <summary>Runs the report (ID or name); gives its text, format, organisation and file name, or "" and the engine's error.</summary>
    Public Function ReportRun(report As String, Optional ByRef outputFormat As Reports.ReportBase.ReportOutputFormats = Reports.ReportBase.ReportOutputFormats.csv, Optional ByRef instCodes As String = "", Optional ByRef reportFilename As String = "") As String
      Dim def As DataRow = FindReport(report)
      If def Is Nothing Then Return ""
      If Not [Enum].TryParse(CStr(def("Format")), True, outputFormat) Then outputFormat = Reports.ReportBase.ReportOutputFormats.csv
      Dim instID As Integer = CInt(def("InstID"))
      instCodes = CStr(instID)
      Dim name As String = CStr(def("Name"))
      reportFilename = Text.RegularExpressions.Regex.Replace(name, "[^A-Za-z0-9_.-]", "_") & "." & If(outputFormat = Reports.ReportBase.ReportOutputFormats.xhtml, "html", outputFormat.ToString())
      Dim rows As DataTable = siGlobs.objWrap.Query("SELECT " & String.Join(",", Columns) & " FROM log WHERE (@p0=0 OR InstID=@p0) AND (@p1='' OR FIND_IN_SET(Action, @p1)) AND (@p2=0 OR LogTime >= NOW() - INTERVAL @p2 DAY) ORDER BY LogTime, ID", instID, CStr(def("Actions")), CInt(def("Days")))
      Dim sb As New Text.StringBuilder()
      Select Case outputFormat
        Case Reports.ReportBase.ReportOutputFormats.csv
          sb.AppendLine(String.Join(",", Columns))
          For Each row As DataRow In rows.Rows
            sb.AppendLine(String.Join(",", Columns.Select(Function(c) """" & CellText(row, c).Replace("""", """""") & """")))
          Next
        Case Reports.ReportBase.ReportOutputFormats.xml
          sb.Append("<?xml version=""1.0"" encoding=""utf-8""?><Report><Name>").Append(SILUtility.XHTMLClean(name)).Append("</Name>")
          For Each row As DataRow In rows.Rows
            sb.Append("<Row>")
            For Each c As String In Columns
              sb.Append(SILUtility.MakeTag(c, SILUtility.XHTMLClean(CellText(row, c))))
            Next
            sb.Append("</Row>")
          Next
          sb.Append("</Report>")
        Case Else
          If outputFormat = Reports.ReportBase.ReportOutputFormats.xhtml Then
            sb.Append("<?xml version=""1.0"" encoding=""utf-8""?><!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd""><html xmlns=""http://www.w3.org/1999/xhtml"">")
          Else
            sb.Append("<!DOCTYPE html><html>")
          End If
          sb.Append("<head><title>").Append(SILUtility.XHTMLClean(name)).Append("</title></head><body><h1>").Append(SILUtility.XHTMLClean(name)).Append("</h1><table><tr>")
          For Each c As String In Columns
            sb.Append("<th>").Append(c).Append("</th>")
          Next
          sb.Append("</tr>")
          For Each row As DataRow In rows.Rows
            sb.Append("<tr>")
            For Each c As String In Columns
              sb.Append("<td>").Append(SILUtility.XHTMLClean(CellText(row, c))).Append("</td>")
            Next
            sb.Append("</tr>")
          Next
          sb.Append("</table></body></html>")
      End Select
      Return sb.ToString()
    End Function

    Private Shared Function CellText(row As DataRow, column As String) As String
      Return SILDBWrap.MakeNonNull(row(column), "")
    End Function

    ''' <summary>The report's definition as XML, to be imported elsewhere; "" and the engine's error when there is none.</summary>
    Public Function ReportMakeExport(report As String) As String
      Dim def As DataRow = FindReport(report)
      If def Is Nothing Then Return ""
      Return "<?xml version=""1.0"" encoding=""utf-8""?>" & SILUtility.MakeTag("ReportExport", SILUtility.MakeTag("Report",
        SILUtility.MakeTag("Name", SILUtility.XHTMLClean(CStr(def("Name")))), SILUtility.MakeTag("Format", SILUtility.XHTMLClean(CStr(def("Format")))),
        SILUtility.MakeTag("Actions", SILUtility.XHTMLClean(CStr(def("Actions")))), SILUtility.MakeTag("Days", CStr(def("Days")))))
    End Function

  End Class

End Namespace
