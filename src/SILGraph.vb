Imports System.Drawing

''' <summary>
''' Produces GIF graphs for a web request. SILGraph_Main checks the session user, picks a graph from
''' the request arguments, and builds it with one of the drawing helpers, which return GIF bytes. It
''' keeps those bytes in OutputBytes and copies them into MemStream for the caller to send. When the
''' user check fails, it writes an error page to the response instead.
''' </summary>
Public Class SILGraph

    ''' <summary>
    ''' Assigned only inside SILGraph_Main, so every graph function below depends on SILGraph_Main
    ''' having run first. The graphs read their request arguments, user and debug objects from here.
    ''' </summary>
    Private siGlobs                     As ClassLib.SILGlobals
    ' Debug info for the current thread
    Public ErrorCode                    As Integer
    ''' <summary>
    ''' Together with ErrorCode, starts at its default and is set only when the user check in
    ''' SILGraph_Main fails. A nonzero ErrorCode sends the request to the error page instead of any
    ''' graph.
    ''' </summary>
    Public ErrorDescription             As String

#Region " Constants for Graph Display "

    ''' <summary>
    ''' Brush for the text labels of the folder, uploader, downloader and transfer graphs.
    ''' </summary>
    Private _LabelBrush                 As System.Drawing.Brush = System.Drawing.Brushes.Black

    ''' <summary>
    ''' Grid and axis colour used by the two per-day transfer line graphs.
    ''' </summary>
    Private _AxisColor                  As System.Drawing.Color = System.Drawing.Color.LightGray

    ''' <summary>
    ''' Bitmap width in pixels for the bar graphs and the per-day transfer graphs. The memory, CPU
    ''' and transfer-size/count graphs take their width from Arg04 instead.
    ''' </summary>
    Private _GraphWidth                 As Integer = 420

    ' Special string constant used to indicate when a horizontal axis
    ' label should not be drawn.
    Const SkipLabel                     As String = "(n)"

#End Region

#Region " Readonly (Get Only) properties "

    ' Variables for holding graph image data
    Private _ContentType                As String = "image/gif"
    Private _HeaderContentLength        As String
    ''' <summary>
    ''' Set only after a graph has been produced, so it stays Nothing on the error-page path.
    ''' </summary>
    Private _HeaderContentDisposition   As String
    ''' <summary>
    ''' Created with the object and written once by SILGraph_Main. It stays empty when no graph
    ''' bytes were produced.
    ''' </summary>
    Private _MemStream                  As IO.MemoryStream = New IO.MemoryStream
    ''' <summary>
    ''' Result of the selected graph function. It is Nothing when FolderBytes, TopUploaders or
    ''' TopDownloaders refuse the user.
    ''' </summary>
    Private _OutputBytes                As Byte()
    ''' <summary>
    ''' Always "image/gif", which matches the format every drawing helper saves in.
    ''' </summary>
    Public ReadOnly Property ContentType() As String
        Get
            Return Me._ContentType
        End Get
    End Property

    Public ReadOnly Property HeaderContentLength() As String
        Get
            Return Me._HeaderContentLength
        End Get
    End Property
    Public ReadOnly Property HeaderContentDisposition() As String
        Get
            Return Me._HeaderContentDisposition
        End Get
    End Property
    Public ReadOnly Property MemStream() As IO.MemoryStream
        Get
            Return _MemStream
        End Get
    End Property

    Public ReadOnly Property OutputBytes() As Byte()
        Get
            Return Me._OutputBytes
        End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Does no setup; siGlobs stays Nothing until SILGraph_Main runs.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Main "

    ''' <summary>
    ''' Wraps SILGraph_Main so that no exception reaches the page. Exceptions are only logged, with
    ''' message and stack trace, through siGlobs' debug object; they are not rethrown.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As System.Web.HttpRequest, _
                    ByRef parmResponse As System.Web.HttpResponse, _
                    ByRef parmSession As System.Web.SessionState.HttpSessionState, _
                    ByRef parmPage As System.Web.UI.Page)
        ' Anything thrown after siGlobs is created also skips CleanupVariables at the end of
        ' SILGraph_Main, because that call is not in a Finally.
        Try
            SILGraph_Main(parmRequest, parmResponse, parmSession, parmPage)
        Catch ex As Exception

            ' Handle standard exceptions here.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.dlErrors, "SILGraph: Caught exception: " & ex.Message)
            ' The caller then sees whatever state existed when the exception happened, usually an
            ' empty MemStream.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.dlErrors, "SILGraph: Exception stack trace: " & vbCrLf & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole request: builds fresh globals, reads the incoming variables and resolves the
    ''' user (anonymous users get their InstID from a cookie). It then requires a named user whose
    ''' info loads, dispatches on Arg01 and either fills MemStream or writes an error page.
    ''' CleanupVariables is called on both the graph and the error path.
    ''' </summary>
    Public Sub SILGraph_Main(ByRef parmRequest As System.Web.HttpRequest, _
                             ByRef parmResponse As System.Web.HttpResponse, _
                             ByRef parmSession As System.Web.SessionState.HttpSessionState, _
                             ByRef parmPage As System.Web.UI.Page)

        ' All ASPX files should have this header to gain access to the Main module
        ' and for initialization.

        Dim siUsername                  As String
        ' Left at 0 unless the long-term cookie holds a number.
        Dim siLockInstID                As Integer
        ' Grows into a log prefix that tells where in the request a message came from.
        Dim ErrorPoint                  As String

        ' Order matters here: InitGlobals binds the request, response and session, then
        ' InitVariables runs, then GetIncomingVariables reads the request arguments that the graph
        ' functions use.
        siGlobs = New ClassLib.SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession)
        siGlobs.InitVariables(True)

        siGlobs.objDebug.Log(ClassLib.DebugLevels.dlEveryCall, _
                        "---------------------- ViewGraph.aspx starting ------------------------")

        ' Grab all Request variables and create filtered FormVariable dictionary
        siGlobs.GetIncomingVariables(False)

        ' An empty value is treated as an anonymous visitor below.
        siUsername = siGlobs.objSession.GetValue("MyUsername")

        ' If there is no Username, we assume they are anonymous, and set their InstID as such
        If siUsername = "" Then

            ' this builds on the Init which had to assume anonymous as instID 0
            ' we needed to be instID 0 to be able to find the cookie which tells what
            ' InstID we should be in... so now set us up for real...
            Try
                ' A missing cookie or a value that is not an integer lands in the empty Catch, so
                ' siLockInstID keeps 0 and the user is set up as anonymous in instance 0.
                siLockInstID = Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
            Catch
                ' ignore, use default of zero
            End Try

            ' so now set our user data to this InstID
            siGlobs.objUser.ActAsAnonymousInInst(siLockInstID)

        End If

        ' Reset here so each run starts its log prefix afresh.
        ErrorPoint = "ViewGraph.aspx:Main:"

        ' Get user info for display (and who can do what)
        ErrorPoint = ErrorPoint & "Filling In User Object for Username '" & siUsername & "':"
        ' We could have gotten to this point without a username in 2 ways:
        '  1) A first time user with a valid template/orginst on default.asp
        '  2) Someone trying to hack, by going to a valid template but without 
        '     having an active session.
        '  We need to distinquish between these cases.
        If Trim(siUsername) <> "" Then
            ' Only a return value of exactly 40 counts as a loaded user. Any other value sets
            ' error 2050 with message 43000 and is logged as a warning.
            If siGlobs.objUser.fillInfo(siUsername, False, "", False) = 40 Then
                ' _Err is false.  Process the request.
                siGlobs.objDebug.Log(ClassLib.DebugLevels.DebugL06VerboseVariableDump, ErrorPoint & "OK: Username:" & siGlobs.objUser.Username & _
                                        " InstID:" & siGlobs.objUser.InstID)
            Else
                ' The message text comes from the localisation object by id, so the wording is not
                ' in this file.
                ErrorDescription = siGlobs.objI11N.GetMsg(43000)
                ' The same code, 2050, is used for a failed user load and for a missing username.
                ErrorCode = 2050
                siGlobs.objDebug.Log(ClassLib.DebugLevels.dlWarning, ErrorPoint & "ERROR: " & ErrorDescription)
            End If
        Else
            ' A blank or whitespace-only username always ends here. So even an anonymous visitor
            ' set up above gets the error page, never a graph.
            ErrorDescription = siGlobs.objI11N.GetMsg(43001)
            ErrorCode = 2050
        End If

        ' Graph output is produced only when neither user check set ErrorCode.
        If ErrorCode = 0 Then

            ' Inst filter set by GetIncomingVariables, no need to do it here

            Select Case LCase(siGlobs.Arg01)
                ' Arg01 is compared in lower case, so the graph name is case-insensitive. The five
                ' database-backed graphs get Arg02 as the InstID to report on and do their own
                ' permission check.
                Case "transfercount"
                    _OutputBytes = TransferCount(siGlobs.Arg02)
                Case "transferbytes"
                    _OutputBytes = TransferBytes(siGlobs.Arg02)
                Case "folderbytes"
                    _OutputBytes = FolderBytes(siGlobs.Arg02)
                Case "topuploaders"
                    _OutputBytes = TopUploaders(siGlobs.Arg02)
                Case "topdownloaders"
                    _OutputBytes = TopDownloaders(siGlobs.Arg02)
                Case "currentdiskusage"
                    ' The disk, memory, CPU and transfer-size/count graphs take no InstID. They
                    ' plot values passed in Arg04 onward and do no permission check of their own.
                    _OutputBytes = CurrentDiskUsage()
                Case "memorygraph"
                    _OutputBytes = MemoryGraph()
                Case "cpugraph"
                    _OutputBytes = CPUGraph()
                Case "xfercountgraph"
                    _OutputBytes = XferCountGraph()
                Case "xfersizegraph"
                    _OutputBytes = XferSizeGraph()
                Case Else
                    ' Any unrecognised or empty Arg01 gets the fixed placeholder image instead of
                    ' an error.
                    _OutputBytes = GenericGIF()
            End Select

            ' Write out the GIF image data (none where the user may not see the graph)
            If Me._OutputBytes IsNot Nothing Then Me._MemStream.Write(Me._OutputBytes, 0, Me._OutputBytes.Length)

            ' Suggested filename of the attachment
            Me._HeaderContentDisposition = "inline; filename=""graph.gif"""

        Else
            ' Something went wrong.  Display misc error page.
            Dim errMsg As String = siGlobs.objI11N.GetMsg(43002) + " " + ErrorDescription
            ' The error page is XML (user identity plus a Message element, wrapped in a Worksheet
            ' element) run through an XSL transform. The result is written straight to the
            ' response, not to MemStream.
            Dim xmlStr As String = siGlobs.objUser.XMLIdentity("") + ClassLib.SILUtility.MakeTag("Message", errMsg)
            xmlStr = ClassLib.SILUtility.MakeTag("Worksheet", xmlStr)
            siGlobs.objDebug.Log(ClassLib.DebugLevels.dlWarning, "SILView Error:" + errMsg)
            siGlobs.MyResponse.Write(siGlobs.objUtility.XMerge(xmlStr, "downloadfileerror25.xsl"))
        End If

        ' Called on both the graph and the error path, but only when nothing above has thrown.
        siGlobs.CleanupVariables()
    End Sub

#End Region

#Region " Draw Bar Graph "

    ''' <summary>
    ''' Draws one horizontal row per sample, from 1 to NSamples: a text label with up to four
    ''' coloured bars beneath it. Bar lengths are scaled to MaxData. Labels and every non-Nothing
    ''' data array must have entries at indices 1 through NSamples; index 0 is ignored. Data values
    ''' are numeric strings. The bitmap height grows with NSamples, and the image is returned as GIF
    ''' bytes.
    ''' </summary>
    Private Function DrawBarGraph(ByVal Width As Integer, ByVal Spacing As Integer, _
                                    ByVal FontSize As Integer, ByVal NSamples As Integer, _
                                    ByVal DataLineWidth As Integer, ByVal Labels As String(), _
                                    ByVal MaxData As Double, ByVal AxisLabelBrush As Brush, _
                                    ByRef Data1 As String(), ByVal Data1Color As Color, _
                                    ByRef Data2 As String(), ByVal Data2Color As Color, _
                                    ByRef Data3 As String(), ByVal Data3Color As Color, _
                                    ByRef Data4 As String(), ByVal Data4Color As Color) As Byte()

        Dim i As Integer
        Dim xFloor As Integer
        Dim xRight As Integer
        Dim xY As Integer
        Dim xYFloor As Integer
        Dim NData As Integer = 0
        ' Dividing with "/" gives a Double, and assigning it to an Integer rounds half to even.
        ' For example, 5 / 2 = 2.5 becomes 2, while 3 / 2 = 1.5 becomes 2.
        Dim HalfData As Integer = DataLineWidth / 2

        ' NData counts the supplied data sets. It only sizes each row; bars are still placed by
        ' their own slot number, Data1 to Data4.
        If (Not Data1 Is Nothing) Then
            NData = NData + 1
        End If
        If (Not Data2 Is Nothing) Then
            NData = NData + 1
        End If
        If (Not Data3 Is Nothing) Then
            NData = NData + 1
        End If
        If (Not Data4 Is Nothing) Then
            NData = NData + 1
        End If

        ' Prevents a division by zero when every value is zero. Each bar then falls back to the
        ' one-pixel stub.
        If MaxData = 0 Then
            MaxData = 1
        End If

        ' Width including margins
        Dim DrawWidth As Integer = Width - (Spacing * 2)
        ' Row height is the top gap, the label, and one bar plus gap per data set. With
        ' FolderBytes' values (Spacing 3, FontSize 8, DataLineWidth 5, one set, HalfData 2) it is
        ' 6 + 8 + 8 + 2 = 24. DrawWidth is 420 - 6 = 414.
        Dim TextHeight As Integer = Spacing * 2 + NData * (DataLineWidth + Spacing) + FontSize + HalfData
        ' Example: 10 rows of 24 plus 6 pixels of margin give a 246-pixel-high image. With zero
        ' rows the image is only 2 * Spacing high and stays blank.
        Dim Height As Integer = TextHeight * NSamples + Spacing * 2
        Dim MemStream As System.IO.MemoryStream = New System.IO.MemoryStream
        ' Drawn in 24-bit colour and converted to GIF only when saved at the end.
        Dim GI As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(GI)
        Dim fnt As Font = New Font(System.Drawing.FontFamily.GenericSansSerif, FontSize, FontStyle.Regular)
        ' Clear the bitmap
        g.Clear(Color.White)

        ' Calculate the location of the left edge of the data and the text.
        xFloor = Spacing

        ' Row i's label starts at y = Spacing + (i - 1) * TextHeight. The first bar sits 2 *
        ' Spacing + FontSize lower, and is centred HalfData further down because a pen line is
        ' centred on its y. In the example, row 1 has its label at y = 3 and its bar centred at y
        ' = 19.
        For i = 1 To NSamples
            ' Calculate where the top of our label is
            xYFloor = Spacing + (i - 1) * TextHeight
            ' And where the bottom is
            xY = xYFloor + Spacing * 2 + FontSize


            'Draw whichever data sets were set:

            Dim myPen As Pen

            If Not Data1 Is Nothing Then
                myPen = New Pen(Data1Color, DataLineWidth)
                ' Right edge of the bar needs to be at least one pixel,
                xRight = xFloor + DrawWidth * (Data1(i) / MaxData)
                ' The numeric string is converted for the division, and the Double result is
                ' rounded to an Integer pixel. For instance, a value half of MaxData gives 3 + 207
                ' = 210, and a value equal to MaxData reaches 417, which is Width - Spacing. Tiny
                ' values round to xFloor, so the end is pushed one pixel out to leave a stub.
                If xRight = xFloor Then
                    xRight = xFloor + 1
                End If
                ' Pens are made and disposed for each bar, so nothing is left open across rows.
                g.DrawLine(myPen, xFloor, xY + HalfData, xRight, xY + HalfData)
                myPen.Dispose()
            End If

            If Not Data2 Is Nothing Then
                myPen = New Pen(Data2Color, DataLineWidth)
                ' Right edge of the bar needs to be at least one pixel,
                xRight = xFloor + DrawWidth * (Data2(i) / MaxData)
                If xRight = xFloor Then
                    xRight = xFloor + 1
                End If
                ' The second set sits one bar thickness plus one Spacing below the first. The
                ' third and fourth sets below use two and three such steps.
                g.DrawLine(myPen, xFloor, xY + HalfData + DataLineWidth + Spacing, xRight, xY + HalfData + DataLineWidth + Spacing)
                myPen.Dispose()
            End If

            If Not Data3 Is Nothing Then
                myPen = New Pen(Data3Color, DataLineWidth)
                ' Right edge of the bar needs to be at least one pixel,
                xRight = xFloor + DrawWidth * (Data3(i) / MaxData)
                If xRight = xFloor Then
                    xRight = xFloor + 1
                End If
                g.DrawLine(myPen, xFloor, xY + HalfData + (DataLineWidth + Spacing) * 2, xRight, xY + HalfData + (DataLineWidth + Spacing) * 2)
                myPen.Dispose()
            End If

            If Not Data4 Is Nothing Then
                myPen = New Pen(Data4Color, DataLineWidth)
                ' Right edge of the bar needs to be at least one pixel,
                xRight = xFloor + DrawWidth * (Data4(i) / MaxData)
                If xRight = xFloor Then
                    xRight = xFloor + 1
                End If
                g.DrawLine(myPen, xFloor, xY + HalfData + (DataLineWidth + Spacing) * 3, xRight, xY + HalfData + (DataLineWidth + Spacing) * 3)
                myPen.Dispose()
            End If

            ' The label goes at the top of its row, above the bars. This is why Labels must also
            ' reach index NSamples.
            g.DrawString(Labels(i), fnt, AxisLabelBrush, xFloor, xYFloor)
        Next

        ' The Graphics object and font are released before saving, and the bitmap right after.
        ' ToArray copies the stream into the returned array.
        g.Dispose()
        fnt.Dispose()

        GI.Save(MemStream, System.Drawing.Imaging.ImageFormat.Gif)
        GI.Dispose()
        Return MemStream.ToArray()
    End Function

#End Region

#Region " Draw Line Graph "

    ''' <summary>
    ''' Draws up to four series as polylines over a grid. Each series array and AxisLabelsHorz are
    ''' read at indices 1 to NSamples, and point k lies at x = Rule + (k - 1) * TextWidth. The
    ''' vertical scale is rounded so that 11 evenly spaced labels run from MinLabel to MaxLabel.
    ''' Those labels are shown in units of UnitMultiplier, which is written in the top-left corner.
    ''' </summary>
    Private Function DrawLineGraph( _
                                   ByVal Height As Integer, ByVal Width As Integer, _
                                   ByVal Spacing As Integer, _
                                   ByVal FontSize As Integer, ByVal NSamples As Integer, _
                                   ByVal DataLineWidth As Integer, _
                                   ByVal UnitsText As String, _
                                   ByVal AxisColor As Color, _
                                   ByVal AxisShowHorz As Boolean, ByVal AxisShowVert As Boolean, _
                                   ByVal AxisLabelsHorz As String(), ByVal AxisLabelBrush As Brush, _
                                   ByVal VLabelWidth As Integer, _
                                   ByVal MinData As Double, _
                                   ByVal MaxData As Double, _
                                   ByRef Data1 As String(), ByVal Data1Color As Color, _
                                   ByRef Data2 As String(), ByVal Data2Color As Color, _
                                   ByRef Data3 As String(), ByVal Data3Color As Color, _
                                   ByRef Data4 As String(), ByVal Data4Color As Color) As Byte()
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        ' Figure out the data range.
        ' * The idea here is to create a set of equally-spaced
        '   labels on the vertical access, which when multiplied
        '   by {UnitsText} form one of the numbers: 0.2, 0.5, 1,
        '   2, 5, 10, 20, 50, 100, 200, 500, 1000; depending on
        '   the range in question and not to exceed 1000.
        ' * This is something of a brute force pattern maker,
        '   which may lead to a lot of label groupings for long
        '   raw ranges such as but not limited to: 621, 733.

        Dim BigUnitGiven As Boolean = True
        ' The span is divided by 1000 until it is 1000 or less, and the divisions are counted in
        ' UnitMultiplier. For example, MinData 0 and MaxData 2,500,000 end with Range 2.5 and
        ' UnitMultiplier 1,000,000.
        Dim Range As Double = MaxData - MinData
        Dim UnitMultiplier As Long = 1
        Dim MinLabel As Long
        Dim MaxLabel As Long
        Dim RangeLabels As Long
        ' Eleven labels give ten intervals. Each branch below sets LabelStep to one tenth of
        ' MaxLabel - MinLabel, so label 11 always equals MaxLabel.
        Const NTickFixed As Integer = 11
        Dim LabelStep As Double = 0
        ' Declared with upper bound 11; only indices 1 to 11 are filled and drawn.
        Dim AxisLabels(NTickFixed) As String
        While (Range > 1000)
            UnitMultiplier = UnitMultiplier * 1000
            Range = Range / 1000
        End While
        ' MaxLabel is first the rounded-up scaled span, then replaced by the rounded scale top
        ' chosen below.
        MaxLabel = Math.Ceiling(Range)
        MinLabel = Math.Floor(MinData / UnitMultiplier)
        ' Example: with MinData 0 and a scaled span of 73, RangeLabels is 73. That matches "> 50",
        ' so the step is 10 and the axis reads 0, 10, ..., 100.
        RangeLabels = MaxLabel - MinLabel
        ' The branches are checked from the widest down, and the first match wins. Every scale
        ' spans at least 2 label units, so DrawLineData never divides by zero. An all-zero series
        ' gives a span of 0 and falls to the 0 to 2 scale.
        If (RangeLabels > 500) Then
            BigUnitGiven = False
            LabelStep = 100
            MaxLabel = MinLabel + 1000
        ElseIf (RangeLabels > 200) Then
            BigUnitGiven = False
            LabelStep = 50
            MaxLabel = MinLabel + 500
        ElseIf (RangeLabels > 100) Then
            BigUnitGiven = False
            LabelStep = 20
            MaxLabel = MinLabel + 200
        ElseIf (RangeLabels > 50) Then
            BigUnitGiven = False
            LabelStep = 10
            MaxLabel = MinLabel + 100
        ElseIf (RangeLabels > 20) Then
            BigUnitGiven = False
            LabelStep = 5
            MaxLabel = MinLabel + 50
        ElseIf (RangeLabels > 10) Then
            BigUnitGiven = False
            LabelStep = 2
            MaxLabel = MinLabel + 20
        ElseIf (RangeLabels > 5) Then
            BigUnitGiven = False
            LabelStep = 1
            MaxLabel = MinLabel + 10
        ElseIf (RangeLabels > 2) Then
            ' Only this branch and the Else keep BigUnitGiven True, which makes their fractional
            ' labels show one decimal place. The 2.5-million example lands here: step 0.5 and
            ' labels "0.0" to "5.0" in millions.
            LabelStep = 0.5
            MaxLabel = MinLabel + 5
        Else
            LabelStep = 0.2
            MaxLabel = MinLabel + 2
        End If
        Dim LabelValue As Double
        For i = 1 To NTickFixed
            LabelValue = MinLabel + (i - 1) * LabelStep
            If BigUnitGiven = True Then
                AxisLabels(i) = Format(LabelValue, "0.0")
            Else
                ' Whole-number steps are stored as integers without decimals.
                AxisLabels(i) = CInt(LabelValue)
            End If
        Next


        ' Calculate the location of the left edge of the data and the text.
        Dim TextLeft As Integer = Spacing * 2 + VLabelWidth
        ' Rule is the x of the vertical axis: two Spacings plus room for the value labels.
        ' TextFloor is the y of the horizontal axis, leaving room below for the date labels.
        Dim Rule As Integer = TextLeft
        Dim TextFloor As Integer = Height - (Spacing * 2 + FontSize)
        Dim LabelFloor As Integer = Height - Spacing - (Spacing * 2 + FontSize)
        Dim MyWidth As Integer
        ' The plot area also keeps a right margin as wide as VLabelWidth. Example for the transfer
        ' graphs (Width 420, Spacing 3, VLabelWidth 24): Rule = 30 and MyWidth = 420 - 3 - 30 - 24
        ' - 1 = 362.
        MyWidth = Width - Spacing - Rule - VLabelWidth - 1
        ' NSamples points make NSamples - 1 intervals. With 10 samples each interval is Floor(362
        ' / 9) = 40 pixels.
        Dim TextWidth As Integer = Math.Floor(MyWidth / (NSamples - 1))

        Dim VLabelsStep As Integer
        ' Splits the height above the axis into ten equal bands. For Height 180, TextFloor is 166
        ' and LabelFloor is 163, so the step is Floor(162 / 10) = 16 and VLabelHeight is 161.
        VLabelsStep = System.Math.Floor((LabelFloor - 1) / (NTickFixed - 1))
        Dim VLabelHeight As Integer = (NTickFixed - 1) * VLabelsStep + 1

        ' Initialize the bitmap for the chart.
        Dim MemStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim GI As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(GI)
        ' A single one-pixel pen draws every axis, tick and gridline in AxisColor.
        Dim dlbl As Pen = New Pen(AxisColor, 1)
        Dim fnt As Font = New Font(System.Drawing.FontFamily.GenericSansSerif, FontSize, FontStyle.Regular)
        ' Clear the bitmap.
        g.Clear(Color.White)
        ' The x-axis is always shown
        g.DrawLine(dlbl, Rule, TextFloor, Width - Spacing - VLabelWidth, TextFloor)
        ' Draw x-axis time label ticks.
        For i = 1 To NSamples - 1
            ' Tick i is drawn at the x of point i + 1. It is skipped entirely when horizontal
            ' label i is the SkipLabel marker.
            x = Rule + TextWidth * (i)
            If (AxisLabelsHorz(i) <> SkipLabel) Then
                If AxisShowHorz Then
                    ' AxisShowHorz picks between a full-height gridline and a two-pixel tick
                    ' standing on the axis.
                    g.DrawLine(dlbl, x, Spacing, x, TextFloor)
                Else
                    g.DrawLine(dlbl, x, TextFloor - 2, x, TextFloor)
                End If
                ' Text is drawn in another step.
            End If
        Next
        ' The Y axis is always shown.
        g.DrawLine(dlbl, Rule, Spacing, Rule, TextFloor)

        ' Draw vertical grid data
        For i = 1 To NTickFixed - 1
            ' Gridlines sit at TextFloor minus multiples of VLabelsStep. In the example they run
            ' from 150 up to 6.
            y = TextFloor - VLabelsStep * i
            If (AxisShowVert) Then
                g.DrawLine(dlbl, Rule, y, Width - Spacing - VLabelWidth, y)
            Else
                ' Without AxisShowVert, only a two-pixel stub is drawn to the right of the axis.
                g.DrawLine(dlbl, Rule, y, Rule + 2, y)
            End If
        Next

        ' Draw vertical text labels
        For i = 1 To NTickFixed
            ' Label i marks gridline i - 1, with label 1 on the axis itself. Each label is raised
            ' by half the font size (4 pixels for size 8) so the text is centred on its line.
            y = TextFloor - VLabelsStep * (i - 1) - Math.Floor(FontSize / 2)
            ' Value labels start at the left margin, inside the VLabelWidth reserved before Rule.
            g.DrawString(AxisLabels(i), fnt, AxisLabelBrush, Spacing, y)
        Next


        ' Draw data labels
        Dim NN As Integer
        For NN = 1 To NSamples
            If AxisLabelsHorz(NN) <> SkipLabel Then
                ' Shifting left by a third of an interval roughly centres each date under its
                ' point. Entries equal to SkipLabel get no text.
                x = Rule + TextWidth * (NN - 1) - Math.Floor(TextWidth / 3)
                g.DrawString(AxisLabelsHorz(NN), fnt, AxisLabelBrush, x, TextFloor + Spacing)
            End If
        Next

        ' Draw Units (at top left corner)
        Dim Units As String = siGlobs.objUtility.CommaNotateNumber(UnitMultiplier) & " x " & UnitsText
        ' The y works out near the top of the plot: 166 + 3 - 161 = 8 in the example. The label
        ' shows how many raw units one label unit stands for.
        g.DrawString(Units, fnt, AxisLabelBrush, Rule + Spacing, TextFloor + Spacing - VLabelHeight)


        ' The series are drawn from Data4 down to Data1, so Data1 is painted last and stays on top
        ' where lines overlap.
        If (Not Data4 Is Nothing) Then
            ' MaxLabel, MinLabel and UnitMultiplier let DrawLineData convert raw values into pixel
            ' heights on the same scale as the labels.
            DrawLineData(g, Data4, NSamples, Data4Color, DataLineWidth, Rule, TextWidth, TextFloor, VLabelHeight, MaxLabel, MinLabel, UnitMultiplier)
        End If
        If (Not Data3 Is Nothing) Then
            DrawLineData(g, Data3, NSamples, Data3Color, DataLineWidth, Rule, TextWidth, TextFloor, VLabelHeight, MaxLabel, MinLabel, UnitMultiplier)
        End If
        If (Not Data2 Is Nothing) Then
            DrawLineData(g, Data2, NSamples, Data2Color, DataLineWidth, Rule, TextWidth, TextFloor, VLabelHeight, MaxLabel, MinLabel, UnitMultiplier)
        End If
        If (Not Data1 Is Nothing) Then
            DrawLineData(g, Data1, NSamples, Data1Color, DataLineWidth, Rule, TextWidth, TextFloor, VLabelHeight, MaxLabel, MinLabel, UnitMultiplier)
        End If

        ' Drawing resources are released before the GIF is encoded.
        g.Dispose()
        dlbl.Dispose()
        fnt.Dispose()

        GI.Save(MemStream, System.Drawing.Imaging.ImageFormat.Gif)
        GI.Dispose()
        ' Returns a copy of the encoded GIF bytes.
        Return MemStream.ToArray()
    End Function

#End Region

#Region " Draw Color Bar "
    ' Used for displaying disk usage.

    Private Function DrawColorBar(ByVal Width As Integer, _
                                   ByVal Spacing As Integer, _
                                   ByVal NSamples As Integer, _
                                   ByVal DataLineWidth As Integer, _
                                   ByRef Data As Long(), _
                                   ByVal DataColor As Brush()) As Byte()

        ' Stacks one coloured segment per sample left to right in a single bar. Each segment's
        ' width is its share of the total of Data(0) to Data(NSamples - 1). Data and DataColor are
        ' zero-based here, unlike the other drawing helpers.
        Dim i As Integer
        ' The image is only as tall as the bar plus top and bottom Spacing. It is 12 pixels for
        ' CurrentDiskUsage, which passes Spacing 0.
        Dim Height As Integer = DataLineWidth + Spacing * 2
        Dim Sum As Long
        Dim SumEnd As Integer
        Dim Color As Brush
        Dim xL As Integer
        Dim xS As Integer = 0
        ' Width of this section in pixels
        ' Width of the data area (minus margins)
        Dim DrawWidth As Integer = Width - Spacing * 2
        ' Total the bytes so we know the scale
        For i = 0 To NSamples - 1
            ' The total of all segments sets the scale, so the segments together fill DrawWidth.
            Sum = Sum + Data(i)
        Next

        siGlobs.objDebug.Log(ClassLib.DebugLevels.DebugL06VerboseVariableDump, "DispMax=" & Sum)

        Dim MemStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim GI As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(GI)
        ' Clear the bitmap
        g.Clear(System.Drawing.Color.White)

        For i = 0 To NSamples - 1
            Color = DataColor(i)
            ' Current ending corner is previous end
            xS = SumEnd
            ' The "/" gives a Double share, and the product is rounded to whole pixels. Example:
            ' Width 400 with values 100, 300, 0, 0, 600 gives widths 40, 120, 0, 0 and 240.
            xL = DrawWidth * (Data(i) / Sum)
            ' and total lengths of this section to total length so far
            SumEnd = SumEnd + xL

            ' Logs each segment's start, width and running end, to follow the placement when
            ' verbose logging is on.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.DebugL06VerboseVariableDump, "x=" & xS & " xW=" & xL & " xLast=" & SumEnd)

            ' FillRectangle takes x, y, width and height. So with Spacing 0, a segment covers xS
            ' to xS + xL and the full 12-pixel height. Zero-width segments draw nothing visible.
            g.FillRectangle(Color, xS + Spacing, Spacing, xL + Spacing, Spacing + DataLineWidth)
        Next

        g = Nothing

        GI.Save(MemStream, System.Drawing.Imaging.ImageFormat.Gif)
        ' Returns a copy of the GIF bytes.
        Return MemStream.ToArray()
    End Function
#End Region

#Region " Draw Line Data "
    ' Helper for DrawLines
    Private Sub DrawLineData(ByRef MyG As System.Drawing.Graphics, _
                                ByRef MyData As String(), _
                                ByVal NSamples As Integer, _
                                ByVal MyColor As Color, _
                                ByVal MyWidth As Integer, _
                                ByVal xRule As Integer, _
                                ByVal xEleWidth As Integer, _
                                ByVal xFloor As Integer, _
                                ByVal xHeight As Integer, _
                                ByVal MaxData As Long, _
                                ByVal MinData As Long, _
                                ByVal TenPower As Long)

        ' Draws one series as NSamples - 1 connected segments, from point i to point i + 1, for i
        ' from 1 to NSamples - 1. MyData must therefore reach index NSamples.
        Dim MyPen As Pen = New Pen(MyColor, MyWidth)
        Dim x1 As Integer
        Dim x2 As Integer
        Dim y1 As Integer
        Dim y2 As Integer
        Dim i As Integer
        Dim yData As Long

        ' The raw-value span that the full VLabelHeight represents: the label span times the unit.
        ' Because that label span is at least 2, this is never zero.
        yData = (MaxData - MinData) * TenPower

        For i = 1 To NSamples - 1
            x1 = (i - 1) * xEleWidth + xRule
            ' Raw values are numeric strings that convert for the arithmetic, and the result is
            ' rounded to whole pixels. Example: scale 0 to 100 with unit 1, height 161 and floor
            ' 166; a value of 50 gives 166 - 80.5 = 85.5, which rounds half to even to 86.
            y1 = xFloor - ((MyData(i) - MinData) * xHeight / yData)
            x2 = i * xEleWidth + xRule
            y2 = xFloor - ((MyData(i + 1) - MinData) * xHeight / yData)
            MyG.DrawLine(MyPen, x1, y1, x2, y2)
        Next
        ' One pen serves the whole series and is released after the last segment.
        MyPen.Dispose()
    End Sub
#End Region

#Region " Generic GIF "
    ''' <summary>
    ''' A fixed 240 by 60 image with one line of green text. SILGraph_Main uses it when Arg01 names
    ''' no known graph.
    ''' </summary>
    Public Function GenericGIF() As Byte()
        Dim MemStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim GI As Bitmap = New Bitmap(240, 60, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(GI)
        Dim fnt As Font = New Font(System.Drawing.FontFamily.GenericSansSerif, 12, FontStyle.Regular)
        ' Clear the bitmap
        g.Clear(Color.White)

        g.DrawString("ValvoVex Transfer Graph Viewer", fnt, Brushes.Green, 2, 2)

        GI.Save(MemStream, System.Drawing.Imaging.ImageFormat.Gif)
        ' This helper does not dispose its Graphics object, font or bitmap before returning.
        Return MemStream.ToArray()
    End Function
#End Region

#Region " Current DiskUsage "

    ''' <summary>
    ''' Builds the stacked disk-usage bar from five values in Arg05 to Arg09, each converted to
    ''' Long. They are coloured green, red, purple, blue and black in that order, and the bar width
    ''' comes from Arg04.
    ''' </summary>
    Public Function CurrentDiskUsage() As Byte()
        Dim Data(10) As Long
        Dim DataColor(10) As Brush
        Data(0) = siGlobs.Arg05
        DataColor(0) = Brushes.Green
        Data(1) = siGlobs.Arg06
        DataColor(1) = Brushes.Red
        Data(2) = siGlobs.Arg07
        DataColor(2) = Brushes.Purple
        Data(3) = siGlobs.Arg08
        DataColor(3) = Brushes.Blue
        Data(4) = siGlobs.Arg09
        ' The arrays have room for 11 entries, but DrawColorBar is told there are five samples. So
        ' only indices 0 to 4 are read, and the unused slots do not affect the total.
        DataColor(4) = Brushes.Black


        ' width (width of the big bar)
        ' spacing (0)
        ' nsamples (=5 for 4 bars used plus free space)
        ' datalinewidth (=12, for height of the bar)

        Return DrawColorBar(siGlobs.Arg04, 0, 5, 12, Data, DataColor)
    End Function

#End Region

#Region " Memory Graph "

    ' Arg09, arg10, and arg11 are not used here

    Public Function MemoryGraph() As Byte()
        ' Arg05 holds the comma-separated values and Arg06 the matching horizontal labels. Split
        ' returns a zero-based array, and DrawLineGraph reads indices 1 through NN.
        Dim Data01 As String() = Split(siGlobs.Arg05, ",")
        Dim Data02 As String() = Split(siGlobs.Arg06, ",")
        ' NN is the upper bound of the split value array, one less than its count. For "10,20,30",
        ' NN is 2, so the plotted points are 20 and 30.
        Dim NN As Integer = Data01.GetUpperBound(0)
        ' 140 pixels high, width from Arg04, with Spacing 4, font size 8, one-pixel lines and
        ' value-label width 18. The scale runs from 0 to the maximum given in Arg07, and the
        ' single series is green.
        Return DrawLineGraph( _
             140, siGlobs.Arg04, 4, 8, NN, 1, "KB", Color.Gray, True, True, _
              Data02, Brushes.Gray, 18, 0, siGlobs.Arg07, Data01, Color.Green, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region " CPU Graph "

    ' Arg09, arg10, and arg11 are not used here

    Public Function CPUGraph() As Byte()
        ' Parsed exactly like MemoryGraph: values from Arg05 and labels from Arg06.
        Dim Data01 As String() = Split(siGlobs.Arg05, ",")
        Dim Data02 As String() = Split(siGlobs.Arg06, ",")
        Dim NN As Integer = Data01.GetUpperBound(0)
        ' Same layout as the memory graph, with a blue series, "% of CPU" units and the scale top
        ' taken from Arg07.
        Return DrawLineGraph( _
                140, siGlobs.Arg04, 4, 8, NN, 1, "% of CPU", Color.Gray, True, True, _
                Data02, Brushes.Gray, 18, 0, siGlobs.Arg07, Data01, Color.Blue, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region " Xfer Size Graph "

    ''' <summary>
    ''' Two series: Arg05 is drawn red and on top, and Arg06 is drawn blue. Arg07 gives the
    ''' horizontal labels and Arg08 the scale maximum.
    ''' </summary>
    Public Function XferSizeGraph() As Byte()
        Dim Data01 As String() = Split(siGlobs.Arg05, ",")
        Dim Data02 As String() = Split(siGlobs.Arg06, ",")
        Dim Data03 As String() = Split(siGlobs.Arg07, ",")
        ' The point count comes from the first series only, so Arg06 and Arg07 must have at least
        ' as many entries as Arg05.
        Dim NN As Integer = Data01.GetUpperBound(0)
        ' Returns an array of bytes (binary data to be inserted as the image into html
        ' using IMG src="viewgraph.aspx?graphtype=xxx&Arg02=yyy&Arg03=zzz...." )
        Return DrawLineGraph( _
               140, siGlobs.Arg04, 4, 8, NN, 1, "bytes", Color.Gray, True, True, _
           Data03, Brushes.Gray, 18, 0, siGlobs.Arg08, Data01, Color.Red, Data02, Color.Blue, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region " Xfer Count Graph "

    ''' <summary>
    ''' Same argument layout as XferSizeGraph (Arg05 red, Arg06 blue, labels Arg07, maximum Arg08),
    ''' with "# of Transfers" as the units text.
    ''' </summary>
    Public Function XferCountGraph() As Byte()
        Dim Data01 As String() = Split(siGlobs.Arg05, ",")
        Dim Data02 As String() = Split(siGlobs.Arg06, ",")
        Dim Data03 As String() = Split(siGlobs.Arg07, ",")
        ' The point count again comes from the Arg05 series alone.
        Dim NN As Integer = Data01.GetUpperBound(0)
        ' Returns an array of bytes (binary data to be inserted as the image into html
        ' using IMG src="viewgraph.aspx?graphtype=xxx&Arg02=yyy&Arg03=zzz...." )
        Return DrawLineGraph( _
               140, siGlobs.Arg04, 4, 8, NN, 1, "# of Transfers", Color.Gray, True, True, _
           Data03, Brushes.Gray, 18, 0, siGlobs.Arg08, Data01, Color.Red, Data02, Color.Blue, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region " Folder Bytes "

    ''' <summary>
    ''' Ranks folders by the total size of their files and draws the largest NumEntries as green
    ''' bars, each labelled with its path and byte total. It returns Nothing when the user lacks
    ''' permission; SILGraph_Main then writes no image bytes.
    ''' </summary>
    Public Function FolderBytes(ByRef InstID As String, Optional ByRef NumEntries As Integer = 10) As Byte()
        Dim xRS As Core.ADORecordset = Nothing
        Dim SQLString As String
        Dim Data1(NumEntries) As String
        Dim Data1Labels(NumEntries) As String
        Dim x As Integer
        Dim MaxData As Long
        Dim FilterStr As String = String.Empty

        ' Access is granted at permission level 20 or more for the user's own InstID, or at level
        ' 40 or more for any InstID. CInt on a non-numeric InstID throws, and that exception
        ' reaches Main's handler.
        If ((siGlobs.objUser.Permission >= 20 And _
             siGlobs.objUser.InstID = CInt(InstID)) Or (siGlobs.objUser.Permission >= 40)) Then
            ' Only display graphs if the user is at least an inst admin

            ' Filter out all org audit statistics down to none if an InstID is given but is not 0
            ' If InstID = 0, run the default unfiltered query which will include an Org field for
            ' all filesets.

            If (CInt(InstID) > 0) Then
                ' A positive InstID limits the totals to that instance's files. InstID 0 leaves
                ' the query unfiltered across all instances.
                FilterStr = "AND Files.InstID='" & CInt(InstID) & "' "
            End If

            ' Sums the sizes of files whose Deleted flag is '0' or NULL, grouped by folder,
            ' largest first. Files with FolderID 0 or no matching folder are dropped, and LIMIT
            ' caps the rows at NumEntries.
            SQLString = "SELECT " & _
                        "Folders.InstID,Folders.ID,Folders.FolderPath,COALESCE(SUM(Files.FileSize), 0) AS TotalSize" & _
                        " FROM Files" & _
                        " LEFT JOIN Folders ON Files.FolderID=Folders.ID" & _
                                    " WHERE (Files.Deleted='0' OR Files.Deleted IS NULL)" & _
                                        " AND Files.FolderID <> 0" & _
                                        " AND Folders.ID IS NOT NULL " & _
                                        FilterStr & _
                                    "GROUP BY Folders.ID, Folders.FolderPath, Folders.InstID" & _
                                    " ORDER BY TotalSize DESC" & _
                                    " LIMIT " & NumEntries & ";"
            siGlobs.objWrap.DoReadQuery(SQLString, xRS, True, True)
            ' Shrinks the row count to the rows actually returned, so DrawBarGraph draws no empty
            ' rows. Because NumEntries is ByRef, the caller's variable changes too.
            If NumEntries > xRS.RecordCount Then
                NumEntries = xRS.RecordCount
            End If
            x = 1
            While Not xRS.EOF
                If x = 1 Then
                    ' Rows arrive largest first, so the first row seeds MaxData. The comparison
                    ' further down keeps MaxData right even if that order changed.
                    MaxData = xRS("Totalsize").Value
                End If
                ' Rows are stored from index 1 to match DrawBarGraph's one-based reading. Index 0
                ' stays empty.
                Data1(x) = CLng(xRS("TotalSize").Value())

                Data1Labels(x) = xRS("FolderPath").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CLng(xRS("TotalSize").Value())) & " bytes)"
                ' When showing every instance, each label also names the instance the folder
                ' belongs to.
                If (CInt(InstID) = 0) Then
                    Data1Labels(x) = Data1Labels(x) + " (Org #" & xRS("InstID").Value & ")"
                End If
                If CLng(xRS("TotalSize").Value) > MaxData Then
                    MaxData = xRS("TotalSize").Value
                End If
                x = x + 1
                xRS.MoveNext()
            End While
            ' Bars 420 pixels wide with Spacing 3, font 8 and 5-pixel-thick green bars, one data
            ' set only.
            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, Data1Labels, _
                                MaxData, _LabelBrush, Data1, Color.Green, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Else
            Return Nothing
        End If


    End Function
#End Region

#Region " Top Uploaders "

    ''' <summary>
    ''' Ranks users by the total bytes of their successful uploads and draws the top NumEntries
    ''' (default 5) as red bars. It uses the same permission rule and InstID filtering as
    ''' FolderBytes.
    ''' </summary>
    Public Function TopUploaders(ByRef InstID As String, Optional ByRef NumEntries As Integer = 5) As Byte()

        Dim RS As Core.ADORecordset = Nothing
        Dim SQLString As String
        Dim Count(NumEntries) As String
        Dim LabelArray(NumEntries) As String
        ' ^^ An array of labels (which in this graph gives the username followed
        ' by the total bytes, in parentheses
        Dim x As Integer
        ' Left at 0 if no rows come back. DrawBarGraph then treats it as 1, and with zero rows
        ' nothing is drawn.
        Dim MaxData As Long = 0 ' Initialize for safety's sake
        ' A string variable to help with the filter
        Dim FilterStr As String = String.Empty

        ' Same access rule as FolderBytes: level 20 or more for one's own instance, or level 40 or
        ' more for any.
        If ((siGlobs.objUser.Permission >= 20 And siGlobs.objUser.InstID = CInt(InstID)) Or (siGlobs.objUser.Permission >= 40)) Then

            ' Filter out all org audit statistics down to none if an InstID is given but is not 0
            ' If InstID = 0, run the default unfiltered query which will include an Org field for
            ' all filesets.
            If (CInt(InstID) > 0) Then
                FilterStr = " AND log.InstID='" & CInt(InstID) & "' "
            End If

            ' Only log rows with the upload action string and Error '0' count. Rows for the user
            ' 'Automation' and for names with no users row are left out. Totals are per user and
            ' instance, largest first.
            SQLString = "SELECT " & _
                        "log.Username,SUM(log.XferSize) AS xsize," & _
                        "users.RealName AS RName,log.InstID" & _
                        " FROM log" & _
                        " LEFT JOIN users ON log.Username=users.Username" & _
                        " WHERE action='" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Upload) & "' AND log.Error='0' AND log.username != 'Automation' AND users.Username IS NOT NULL " & _
                        FilterStr & "GROUP BY log.Username,users.RealName,log.InstID" & _
                        " ORDER BY xsize DESC" & _
                        " LIMIT " & NumEntries & ";"

            siGlobs.objWrap.DoReadQuery(SQLString, RS, True, True)
            ' Caps the drawn rows at what the query returned; NumEntries is ByRef, as in
            ' FolderBytes.
            If NumEntries > RS.RecordCount Then
                NumEntries = RS.RecordCount
            End If
            x = 1
            While Not RS.EOF
                If x = 1 Then
                    MaxData = RS("xsize").Value
                End If

                Count(x) = CLng(RS("xsize").Value())
                ' Labels show the user's real name from the users table, not the login name,
                ' followed by the comma-formatted byte total.
                LabelArray(x) = RS("RName").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CLng(RS("xsize").Value)) & " bytes)"
                If (CInt(InstID) = 0) Then
                    LabelArray(x) = LabelArray(x) + " (Org #" & RS("InstID").Value & ")"
                End If
                If Count(x) > MaxData Then
                    MaxData = Count(x)
                End If
                x = x + 1
                RS.MoveNext()
            End While
            ' Same bar layout as FolderBytes, drawn in red.
            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, LabelArray, MaxData, _LabelBrush, Count, Color.Red, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region " Top Downloaders "

    ''' <summary>
    ''' Identical to TopUploaders except that it counts the download action and draws blue bars.
    ''' </summary>
    Public Function TopDownloaders(ByRef InstID As String, Optional ByRef NumEntries As Integer = 5) As Byte()

        Dim RS As Core.ADORecordset = Nothing
        Dim SQLString As String
        Dim Count(NumEntries) As String
        Dim LabelArray(NumEntries) As String
        ' ^^ An array of labels (which in this graph gives the username followed
        ' by the total bytes, in parentheses)
        Dim x As Integer
        Dim MaxData As Long = 0 ' Initialize for safety's sake
        ' A string variable to help with the filter
        Dim FilterStr As String = String.Empty

        ' Same permission rule as the other database-backed graphs.
        If ((siGlobs.objUser.Permission >= 20 And siGlobs.objUser.InstID = CInt(InstID)) Or (siGlobs.objUser.Permission >= 40)) Then

            ' Filter out all org audit statistics down to none if an InstID is given but is not 0
            ' If InstID = 0, run the default unfiltered query which will include an Org field for
            ' all filesets.
            If (CInt(InstID) > 0) Then
                FilterStr = " AND log.InstID='" & CInt(InstID) & "' "
            End If

            ' Differs from the upload query only in the action string it matches.
            SQLString = "SELECT" & _
                        " log.Username,sum(log.XferSize) AS xsize," & _
                        "users.RealName AS RName,log.InstID" & _
                        " FROM log" & _
                        " LEFT JOIN users ON log.Username=users.Username" & _
                        " WHERE action='" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Download) & "' AND log.Error='0' AND log.username != 'Automation' AND users.Username IS NOT NULL " & FilterStr & _
                        "GROUP BY log.Username,users.RealName,log.InstID" & _
                        " ORDER BY xsize DESC" & _
                        " LIMIT " & NumEntries & ";"

            siGlobs.objWrap.DoReadQuery(SQLString, RS, True, True)
            ' Caps the drawn rows at the rows returned, changing the caller's NumEntries as well.
            If NumEntries > RS.RecordCount Then
                NumEntries = RS.RecordCount
            End If
            x = 1
            While Not RS.EOF
                If x = 1 Then
                    MaxData = RS("xsize").Value
                End If

                Count(x) = CLng(RS("xsize").Value())
                ' The label shows the real name and the comma-formatted download total.
                LabelArray(x) = RS("RName").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CLng(RS("xsize").Value)) & " bytes)"
                If (CInt(InstID) = 0) Then
                    LabelArray(x) = LabelArray(x) + " (Org #" & RS("InstID").Value & ")"
                End If
                If Count(x) > MaxData Then
                    MaxData = Count(x)
                End If
                x = x + 1
                RS.MoveNext()
            End While

            ' Same layout as TopUploaders, in blue.
            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, LabelArray, _
                                    MaxData, _LabelBrush, Count, Color.Blue, Nothing, Nothing, _
                                    Nothing, Nothing, Nothing, Nothing)
        Else
            Return Nothing
        End If

    End Function
#End Region

#Region " TransferCount "

    ' Actual xfercount only really makes sense if a count of each day
    ' determines how many files were transferred that day
    Public Function TransferCount(ByRef InstID As String, Optional ByRef NumDays As Integer = 10) As Byte()
        ' Counts successful upload and download log rows per calendar day. Both series are laid
        ' onto a run of consecutive days ending today, and days with no rows get 0. The result is
        ' drawn as a line graph with downloads in blue and uploads in red. Unauthorised requests
        ' get a two-byte placeholder instead.
        Dim RSUp As Core.ADORecordset = Nothing
        Dim RSDn As Core.ADORecordset = Nothing
        Dim SQLString As String
        Dim DnCount(NumDays) As String
        Dim UpCount(NumDays) As String
        Dim GroupDate(NumDays) As String
        Dim SumCounts(NumDays) As String
        Dim x As Integer
        ' MinData's starting value is replaced before use; the line just before the day loop
        ' resets both bounds to 0.
        Dim MaxData As Long = 0 ' Initialize for safety's sake,
        Dim MinData As Long = Long.MaxValue
        Dim FilterStr As String = ""
        Dim MyDateString As String = ""
        Dim MyDateString2 As String = ""
        Dim myDate As Date
        Dim MyDateNow As Date
        Dim UpDate As String = "0"
        Dim DnDate As String = "0"
        Dim UpSize As Long = 0
        Dim DnSize As Long = 0
        Dim GraphTitle As String = "TransferCount"

        ' Same permission rule as the bar graphs. The failure path here logs the attempt instead
        ' of returning Nothing.
        If ((siGlobs.objUser.Permission >= 20 And siGlobs.objUser.InstID = CInt(InstID)) Or (siGlobs.objUser.Permission >= 40)) Then

            ' Filter out all org audit statistics down to none if an InstID is given but is not 0
            ' If InstID = 0, run the default unfiltered query which will include an Org field for
            ' all filesets.
            If (CInt(InstID) > 0) Then
                ' The filter is unqualified here because the query reads only the log table.
                FilterStr = " AND InstID='" & CInt(InstID) & "' "
            End If

            ' Groups log rows by TO_DAYS(LogTime), which is one group per calendar day. Within a
            ' group, averaging YEAR, MONTH and DAY just returns that day's parts. Rows come newest
            ' first, limited to the NumDays most recent days that have any activity.
            SQLString = "SELECT " & _
                        " ROUND(AVG(YEAR(LogTime)),0) as xYear, " & _
                        " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " & _
                        " ROUND(AVG(DAY(LogTime)),0) as xDay, " & _
                        " COUNT(*) AS Frequency" & _
                        " FROM log " & _
                        " WHERE Action IN ('" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Upload) & "') AND Error='" & 0 & "' " & FilterStr & _
                        " GROUP BY TO_DAYS(LogTime)" & _
                        " ORDER BY xYear DESC, xMonth DESC, xDay DESC" & _
                        " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(SQLString, RSUp, True, True)

            ' Same query for the download action.
            SQLString = "SELECT " & _
                        " ROUND(AVG(YEAR(LogTime)),0) as xYear, " & _
                        " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " & _
                        " ROUND(AVG(DAY(LogTime)),0) as xDay, " & _
                        " COUNT(*) AS Frequency" & _
                        " FROM log " & _
                        " WHERE Action IN ('" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Download) & "') AND Error='" & 0 & "' " & FilterStr & _
                        " GROUP BY TO_DAYS(LogTime)" & _
                        " ORDER BY xYear DESC, xMonth DESC, xDay DESC" & _
                        " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(SQLString, RSDn, True, True)

            ' MoveLast followed by MovePrevious walks each recordset from the oldest day to the
            ' newest. The guard skips a recordset that is already at BOF, meaning one with no
            ' rows.
            If Not RSUp.BOF Then
                RSUp.MoveLast()
            End If
            If Not RSDn.BOF Then
                RSDn.MoveLast()
            End If

            ' UpSize and DnSize are still 0 here, so both bounds start at 0. With non-negative
            ' counts, MinData therefore stays 0.
            MaxData = GreaterOf(UpSize, DnSize)
            MinData = LesserOf(UpSize, DnSize)

            ' x counts down, so days are visited oldest first. The array index NumDays - x runs
            ' from 0 up to NumDays, which is today.
            For x = NumDays To 0 Step -1
                MyDateNow = Now()
                myDate = MyDateNow.Subtract(New TimeSpan(x, 0, 0, 0, 0))
                ' The label is "month/day" without padding. The second key is yyyymmdd with zero
                ' padding, so comparing it as a number follows calendar order.
                MyDateString = myDate.Month & "/" & myDate.Day
                MyDateString2 = Right("0000" & myDate.Year, 4) & _
                                Right("00" & myDate.Month, 2) & _
                                Right("00" & myDate.Day, 2)
                ' This merges the sorted records into the calendar. Records are read until the
                ' last one read is on or after the current day. Because the cursor is already one
                ' record ahead, a record dated later stays held in UpSize/UpDate for a later day.
                ' Example: with records at today-5 and today-2, day today-10 reads today-5 and
                ' shows 0; today-5 shows its count; today-4 reads today-2 and shows 0; today-2
                ' shows its count.
                While (CLng(UpDate) < CLng(MyDateString2)) And Not RSUp.BOF
                    UpSize = RSUp("Frequency").Value
                    UpDate = Right("0000" & RSUp("xYear").Value, 4) & _
                                Right("00" & RSUp("xMonth").Value, 2) & _
                                Right("00" & RSUp("xDay").Value, 2)
                    RSUp.MovePrevious()
                End While
                While (CLng(DnDate) < CLng(MyDateString2)) And Not RSDn.BOF
                    DnSize = RSDn("Frequency").Value
                    DnDate = Right("0000" & RSDn("xYear").Value, 4) & _
                                Right("00" & RSDn("xMonth").Value, 2) & _
                                Right("00" & RSDn("xDay").Value, 2)
                    RSDn.MovePrevious()
                End While
                ' Only an exact match of the held record's date puts its count on this day;
                ' otherwise the day gets 0.
                If (UpDate = MyDateString2) Then
                    UpCount(NumDays - x) = UpSize
                Else
                    UpCount(NumDays - x) = 0
                End If
                If (DnDate = MyDateString2) Then
                    DnCount(NumDays - x) = DnSize
                Else
                    DnCount(NumDays - x) = 0
                End If
                SumCounts(NumDays - x) = CLng(DnCount(NumDays - x)) + CLng(UpCount(NumDays - x))
                GroupDate(NumDays - x) = MyDateString
                ' The bounds are tracked over both series for every day, including index 0. The
                ' count strings convert to Long for GreaterOf and LesserOf.
                MaxData = GreaterOf(MaxData, DnCount(NumDays - x))
                MaxData = GreaterOf(MaxData, UpCount(NumDays - x))
                MinData = LesserOf(MinData, DnCount(NumDays - x))
                MinData = LesserOf(MinData, UpCount(NumDays - x))
            Next
            ' 180 pixels high and 420 wide, with Spacing 3, font 8, 3-pixel lines and a 24-pixel
            ' value-label column. GroupDate gives the horizontal labels; downloads are passed as
            ' Data1 so they are drawn on top.
            Return DrawLineGraph(180, _GraphWidth, 3, 8, NumDays, 3, "Xfers / Day", _
                _AxisColor, True, True, GroupDate, _LabelBrush, 24, MinData, MaxData, _
                DnCount, Color.Blue, UpCount, Color.Red, Nothing, Nothing, Nothing, Nothing)
        Else
            ' The log records the InstID exactly as requested.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.dlComments, "Possible unauthorized attempt to view " & GraphTitle & " for Org #" & InstID)
            ' New Byte(1) has upper bound 1, so this is two zero bytes. SILGraph_Main writes them
            ' to MemStream because the array is not Nothing.
            Return New Byte(1) {}
        End If

    End Function
#End Region

#Region " TransferBytes "
    ' Actual xfercount only really makes sense if a count of each day
    ' determines how many bytes were transferred that day
    Public Function TransferBytes(ByRef InstID As String, Optional ByRef NumDays As Integer = 10) As Byte()
        ' Same merge and drawing as TransferCount, but each day's value is the summed transfer
        ' size in bytes rather than a row count.
        Dim RSUp As Core.ADORecordset = Nothing
        Dim RSDn As Core.ADORecordset = Nothing
        Dim SQLString As String
        Dim DnCount(NumDays) As String
        Dim UpCount(NumDays) As String
        Dim GroupDate(NumDays) As String
        Dim SumCounts(NumDays) As String
        Dim x As Integer
        Dim MaxData As Long = 0 ' Initialize for safety's sake,
        Dim MinData As Long = Long.MaxValue
        Dim FilterStr As String = ""
        Dim MyDateString As String = ""
        Dim MyDateString2 As String = ""
        Dim myDate As Date
        Dim MyDateNow As Date
        Dim UpDate As String = "0"
        Dim DnDate As String = "0"
        Dim UpSize As Long = 0
        Dim DnSize As Long = 0
        Dim GraphTitle As String = "TransferBytes"


        ' Same permission rule as TransferCount.
        If ((siGlobs.objUser.Permission >= 20 And siGlobs.objUser.InstID = CInt(InstID)) Or (siGlobs.objUser.Permission >= 40)) Then

            ' Filter out all org audit statistics down to none if an InstID is given but is not 0
            ' If InstID = 0, run the default unfiltered query which will include an Org field for
            ' all filesets.
            If (CInt(InstID) > 0) Then
                FilterStr = " AND InstID='" & CInt(InstID) & "' "
            End If

            ' Like TransferCount's query, but it returns SUM(XferSize) per day as "size" instead
            ' of a row count.
            SQLString = "SELECT " & _
                        " ROUND(AVG(YEAR(LogTime)),0) as xYear, " & _
                        " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " & _
                        " ROUND(AVG(DAY(LogTime)),0) as xDay, " & _
                        " SUM(XferSize) AS size" & _
                        " FROM log " & _
                        " WHERE Action IN ('" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Upload) & "') AND Error='" & 0 & "' " & FilterStr & _
                        " GROUP BY TO_DAYS(LogTime)" & _
                        " ORDER BY xYear DESC, xMonth DESC, xDay DESC" & _
                        " LIMIT " & NumDays & ";"
            ' Upload totals; the download query that follows differs only in its action string.
            siGlobs.objWrap.DoReadQuery(SQLString, RSUp, True, True)

            SQLString = "SELECT " & _
                        " ROUND(AVG(YEAR(LogTime)),0) as xYear, " & _
                        " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " & _
                        " ROUND(AVG(DAY(LogTime)),0) as xDay, " & _
                        " SUM(XferSize) AS size" & _
                        " FROM log " & _
                        " WHERE Action IN ('" & Core.AuditLogActions.GetActionString(Core.AuditLogActions.File.Download) & "') AND Error='" & 0 & "' " & FilterStr & _
                        " GROUP BY TO_DAYS(LogTime)" & _
                        " ORDER BY xYear DESC, xMonth DESC, xDay DESC" & _
                        " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(SQLString, RSDn, True, True)

            ' Positions both recordsets on their oldest day, as in TransferCount.
            If Not RSUp.BOF Then
                RSUp.MoveLast()
            End If
            If Not RSDn.BOF Then
                RSDn.MoveLast()
            End If

            MaxData = GreaterOf(UpSize, DnSize)
            MinData = LesserOf(UpSize, DnSize)

            For x = NumDays To 0 Step -1
                MyDateNow = Now()
                myDate = MyDateNow.Subtract(New TimeSpan(x, 0, 0, 0, 0))
                MyDateString = myDate.Month & "/" & myDate.Day
                MyDateString2 = Right("0000" & myDate.Year, 4) & _
                                Right("00" & myDate.Month, 2) & _
                                Right("00" & myDate.Day, 2)
                ' The same forward merge as TransferCount, reading the "size" column.
                While (CLng(UpDate) < CLng(MyDateString2)) And Not RSUp.BOF
                    UpSize = RSUp("size").Value
                    UpDate = Right("0000" & RSUp("xYear").Value, 4) & _
                                Right("00" & RSUp("xMonth").Value, 2) & _
                                Right("00" & RSUp("xDay").Value, 2)
                    RSUp.MovePrevious()
                End While
                While (CLng(DnDate) < CLng(MyDateString2)) And Not RSDn.BOF
                    DnSize = RSDn("size").Value
                    DnDate = Right("0000" & RSDn("xYear").Value, 4) & _
                                Right("00" & RSDn("xMonth").Value, 2) & _
                                Right("00" & RSDn("xDay").Value, 2)
                    RSDn.MovePrevious()
                End While
                ' Days with no matching record get 0 bytes.
                If (UpDate = MyDateString2) Then
                    UpCount(NumDays - x) = UpSize
                Else
                    UpCount(NumDays - x) = 0
                End If
                If (DnDate = MyDateString2) Then
                    DnCount(NumDays - x) = DnSize
                Else
                    DnCount(NumDays - x) = 0
                End If
                SumCounts(NumDays - x) = CLng(DnCount(NumDays - x)) + CLng(UpCount(NumDays - x))
                GroupDate(NumDays - x) = MyDateString
                ' Tracks the bounds over both series. MinData starts at 0 from the lines before
                ' the loop.
                MaxData = GreaterOf(MaxData, DnCount(NumDays - x))
                MaxData = GreaterOf(MaxData, UpCount(NumDays - x))
                MinData = LesserOf(MinData, DnCount(NumDays - x))
                MinData = LesserOf(MinData, UpCount(NumDays - x))
            Next
            ' Same layout as TransferCount, with "Bytes / Day" as the units; large totals are
            ' divided down by the thousands multiplier in DrawLineGraph.
            Return DrawLineGraph(180, _GraphWidth, 3, 8, NumDays, 3, "Bytes / Day", _
                _AxisColor, True, True, GroupDate, _LabelBrush, 24, MinData, MaxData, _
                DnCount, Color.Blue, UpCount, Color.Red, Nothing, Nothing, Nothing, Nothing)
        Else
            ' Unauthorised requests are logged and answered with two zero bytes, as in
            ' TransferCount.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.dlComments, "Possible unauthorized attempt to view " & GraphTitle & " for Org #" & InstID)
            Return New Byte(1) {}
        End If

    End Function
#End Region

#Region " Greater of / Lesser of "

    ''' <summary>
    ''' Returns Val2 when the two are equal, which gives the same value. Callers pass numeric
    ''' strings, which are converted to Long on the way in.
    ''' </summary>
    Public Function GreaterOf(ByVal Val1 As Long, ByVal Val2 As Long) As Long
        If Val1 > Val2 Then
            GreaterOf = Val1
        Else
            GreaterOf = Val2
        End If
    End Function

    ''' <summary>
    ''' Mirror of GreaterOf; it returns Val2 on a tie.
    ''' </summary>
    Public Function LesserOf(ByVal Val1 As Long, ByVal Val2 As Long) As Long
        If Val1 < Val2 Then
            LesserOf = Val1
        Else
            LesserOf = Val2
        End If
    End Function
#End Region

End Class
