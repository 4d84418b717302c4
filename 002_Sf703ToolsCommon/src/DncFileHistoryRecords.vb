' Reads file-transfer history rows for one machine tool from the history database and draws them
' as a chart of per-day (or per-hour) columns whose heights are transfer durations.
' Build7DayChartFileTransfer calls BuildFileTransfersDataPointsSet, which runs either the
' three-query 7-day reader BuildFileTransfersGetDataPoints or the single-query 1-day reader
' BuildFileTransferGetDataPointSpecial, both turning each row into a point through FetchDataPoint.
' The shared state is Utility.Parameters.Filter: the set builder may switch its display mode to
' 1-day, and the chart layout reads that mode only afterwards. So the data must be built before
' any axis is configured.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' Builds file-transfer charts from the history table named by TableName; it holds no fields of its
''' own and reads all settings from Utility.
''' </summary>
Public Class DncFileHistoryRecords
    ''' <summary>
    ''' Fixed name of the history table; every SELECT in this class takes its FROM clause from this
    ''' property.
    ''' </summary>
    Public ReadOnly Property TableName As String
        Get
            TableName = "LogDncFiles"
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Flag values where AllTransfers equals 3, the sum of both bits. The query builders here
    ''' accept only the exact values Download, Upload and AllTransfers; None or any other
    ''' combination makes them return Nothing or False.
    ''' </summary>
    <Flags()> Public Enum EFileTransferReportTypes
        None = 0
        Download = 1
        Upload = 2
        AllTransfers = Download + Upload
    End Enum


    ''' <summary>
    ''' Clears and refills the chart with one hidden series per point position, labels and colours
    ''' each point from its category, and adds a category legend. Returns the new chart DataPoint
    ''' whose source point equals dbydLastFocus, so the caller can restore focus, or Nothing when no
    ''' point matches or there is no data.
    ''' </summary>
    Public Function Build7DayChartFileTransfer(ByVal enmContent As EFileTransferReportTypes, _
             ByVal itemStatus As ToolStripItem, _
             ByVal itemIssue As ToolStripItem, _
             ByVal oC As Chart, _
             ByVal enmSelectedChartType As SeriesChartType, _
             ByVal dbydLastFocus As ChtByDaysDataPoint, _
             ByVal dtmUpdateTime As DateTime) As DataPoint
        ' Stays Nothing unless some source point equals dbydLastFocus in the loop below.
        Dim oLastFocus As DataPoint = Nothing
        Dim oDataPoints As Cht7DayDataPointsSet
        oDataPoints = Me.BuildFileTransfersDataPointsSet( _
                        enmContent, itemIssue, _
                        MEvDataPoints.StyleId.SevenDay, _
                        dtmUpdateTime)
        ' Nothing comes back when no machine was selected, the machine is unknown, the user
        ' cancelled a too-much-data prompt, or no set could be made; the return happens before any
        ' series is cleared, so the old chart stays as it was.
        If oDataPoints Is Nothing Then
            UpdateStatus(itemIssue, "no data to display", Color.Red)
            Return Nothing
        Else
            UpdateStatus(itemIssue, "data available to display", Color.Yellow)
        End If

        Dim oChartArea As ChartArea
        ' Only the first chart area is used, so the chart must already contain at least one.
        oChartArea = oC.ChartAreas(0)

        ' Clearing first lets the names span0, span1 and so on be reused on every rebuild without
        ' Add failing on a duplicate name.
        oC.Series.Clear() 'removes series and all data
        oC.Legends.Clear()

        ' A 10-pixel X scrollbar with all buttons, drawn inside the plot area.
        Dim scbX As AxisScrollBar 'Axis.ScrollBar
        scbX = oChartArea.AxisX.ScrollBar
        scbX.Size = 10
        scbX.ButtonStyle = ScrollBarButtonStyles.All
        scbX.IsPositionedInside = True
        scbX = Nothing

        'x axis point is time of day
        If Utility.Parameters.Filter.DisplayMode = ChartFilter.EDisplayMode.Special_1Day Then
            Dim oAxis As Axis
            oAxis = oChartArea.AxisX
            With oAxis
                Dim grdX As Grid 'Axis.MajorGrid
                grdX = .MajorGrid
                grdX.IntervalType = DateTimeIntervalType.Hours
                grdX.Interval = 1
                grdX = Nothing
                '
                .LabelAutoFitStyle = LabelAutoFitStyles.IncreaseFont Or _
                    LabelAutoFitStyles.DecreaseFont Or _
                    LabelAutoFitStyles.StaggeredLabels Or _
                    LabelAutoFitStyles.WordWrap
                ' The "t" format shows short times, with two-hour labels on an hourly grid.
                .LabelStyle.Format = "t"
                .IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount
                .IntervalType = DateTimeIntervalType.Hours
                .Interval = 2
                '
            End With
        End If
        ' Y values are durations built with TimeSerial, which is why the Y labels use a
        ' time-of-day format.
        With oChartArea.AxisY
            'y axis point is time of day
            .LabelStyle.Format = "HH:mm:ss"
            .ScaleView.Zoomable = True
            .ScrollBar.IsPositionedInside = False
            If Utility.Parameters.Filter.DisplayMode = ChartFilter.EDisplayMode.Special_1Day Then
                .IntervalType = DateTimeIntervalType.Minutes
            Else
                .IntervalType = DateTimeIntervalType.Hours
            End If
            'no need to bother with ScaleView.SizeType, instead set everything to minutes
            .ScaleView.MinSize = 2
            .ScaleView.MinSizeType = DateTimeIntervalType.Minutes
            .ScaleView.SmallScrollSize = 1
            .ScaleView.SmallScrollSizeType = DateTimeIntervalType.Minutes

            ' 0.04375 is 1.05 divided by 24, so the 1-day cap on the Y axis is one twenty-fourth
            ' of the 7-day cap.
            If Utility.Parameters.Filter.DisplayMode = ChartFilter.EDisplayMode.Special_1Day Then
                .Maximum = 0.04375
            Else
                .Maximum = 1.05
            End If

        End With

        ' With user selection on, the Y cursor lets the user drag a range to zoom, counted in
        ' minutes.
        Dim vcy As DataVisualization.Charting.Cursor 'CursorY
        vcy = oChartArea.CursorY
        vcy.AutoScroll = True
        vcy.IsUserEnabled = True
        vcy.IsUserSelectionEnabled = True
        vcy.IntervalType = DateTimeIntervalType.Minutes
        Debug.Print("CursorY.Interval = " & CStr(vcy.Interval))
        vcy = Nothing

        ' Counts the span series created so far; it is never reset per day, so every day shares
        ' the same series.
        Dim lngSpans As Integer
        lngSpans = 0

        Dim dtmCount As Date
        Dim iDerivedSeries As Integer
        Dim iDataPoint As Integer
        Dim oDerivedDataPoints As Cht7DayDataPoints
        ' The set holds one entry per day (or per hour in 1-day mode). iDerivedSeries restarts at
        ' 0 for each entry, so the k-th point of every entry goes into series span k. Example: a
        ' day with 3 points and a day with 5 create span0 to span4, and span3 and span4 hold
        ' points only for the second day.
        For Each oBaseDataPoint As ChtByDaysDataPoints In oDataPoints.DataPointsSet
            oDerivedDataPoints = TryCast(oBaseDataPoint, Cht7DayDataPoints)
            iDerivedSeries = 0
            iDataPoint = 0
            Debug.Print("Series = " & CStr(oDerivedDataPoints.BeginTime) & " to " & CStr(oDerivedDataPoints.EndTime))
            For Each oDataPoint As ChtByDaysDataPoint In oDerivedDataPoints.Points
                iDataPoint += 1
                Dim strSeriesName As String
                strSeriesName = ""
                Dim strLabel As String
                strLabel = ""

                Dim s As Series

                ' Debug progress print, written only when the clock value differs from the last
                ' one printed.
                Dim dtmTemp As DateTime
                dtmTemp = DateTime.Now
                If dtmTemp.Equals(dtmCount) = False Then
                    Debug.Print("Completed " & CStr(iDataPoint) & " iterations")
                    dtmCount = dtmTemp
                End If

                ' Creates series lazily until one exists for index iDerivedSeries. Because that
                ' index grows by one per point, each pass adds at most one new series, always
                ' named for the next index.
                While lngSpans <= iDerivedSeries
                    strSeriesName = SpanName(lngSpans)
                    s = oC.Series.Add(strSeriesName)
                    If Not s Is Nothing Then
                        lngSpans += 1
                        s.ChartType = enmSelectedChartType
                        'setting this seems to prevent the error 1810 type 
                        '   mismatch message, possibly due to bug known as VL119661
                        s.YValueType = ChartValueType.Time
                        s.IsVisibleInLegend = False
                    End If
                End While
                ' Picks the series for this point's position within its day.
                strSeriesName = SpanName(iDerivedSeries)

                Dim tpsDuration As TimeSpan
                Dim vtDuration As DateTime
                Dim lngX As Integer
                ' The bar height uses DisplayedDuration, while the tooltip uses ActualDuration.
                ' TimeSerial takes only hours, minutes and seconds, so a duration of 1.02:03:00 is
                ' drawn as 02:03:00.
                tpsDuration = oDataPoint.DisplayedDuration
                vtDuration = TimeSerial(tpsDuration.Hours, tpsDuration.Minutes, tpsDuration.Seconds)
                Dim tpsLabel As TimeSpan
                tpsLabel = oDataPoint.ActualDuration
                Dim dtmLabel As DateTime
                dtmLabel = TimeSerial(tpsLabel.Hours, tpsLabel.Minutes, tpsLabel.Seconds)
                ' Tooltip text such as "00:12:30 [category name]".
                strLabel = dtmLabel.ToString("HH:mm:ss") & " [" & oDataPoint.Category.Name & "]"

                Dim dtp As DataPoint
                s = oC.Series(strSeriesName)
                ' Every point of one day gets the day's BeginTime as its X value, so a day's
                ' points line up on one X position across the span series.
                lngX = s.Points.AddXY(oDerivedDataPoints.BeginTime, vtDuration)
                dtp = s.Points(lngX)
                ' The source point and the chart point reference each other, so code holding
                ' either one can reach the other.
                dtp.Tag = oDataPoint
                oDataPoint.ChartingDataPoint = dtp
                dtp.Color = oDataPoint.Category.DisplayColor
                dtp.BackHatchStyle = oDataPoint.Category.HatchStyle
                dtp.ToolTip = strLabel
                ' Matched by Equals, so this relies on how ChtByDaysDataPoint compares itself to
                ' the earlier focused point.
                If oDataPoint.Equals(dbydLastFocus) Then
                    oLastFocus = dtp
                End If
                iDerivedSeries += 1
            Next
        Next


        ' Series are hidden from the legend and colours are set per point, so the legend is built
        ' from custom items, one per category, using the same colour and hatch.
        Dim lgd As Legend
        lgd = oC.Legends.Add("Categories")

        For Each oCategory As Cht7DayDataCategory In oDataPoints.Categories
            Dim i As Integer
            Dim lgi As LegendItem
            i = lgd.CustomItems.Add(oCategory.DisplayColor, oCategory.Name)
            lgi = lgd.CustomItems(i)
            lgi.BackHatchStyle = oCategory.HatchStyle
        Next

        ' Problems and data availability are reported on itemIssue, and completion on itemStatus.
        UpdateStatus(itemStatus, "done")
        Return oLastFocus


    End Function


    ''' <summary>
    ''' Picks the 7-day or 1-day reader from the filter mode, turns the raw points into a per-day
    ''' set, and asks the user before drawing a day with more than 400 points. In 7-day mode it may
    ''' switch the filter to 1-day mode for the window's start date and continue in the same call.
    ''' Returns Nothing on a missing machine, a cancel, or no data.
    ''' </summary>
    Private Function BuildFileTransfersDataPointsSet( _
            ByVal enmContent As EFileTransferReportTypes, _
            ByVal itemStatus As ToolStripItem, _
            ByVal styleId As MEvDataPoints.StyleId, _
            ByVal dtmUpdateTime As DateTime) As Cht7DayDataPointsSet

        Dim sb As New StringBuilder
        Dim mt As MachineTool
        mt = Nothing
        ' Refreshed before the key lookup below, so the lookup sees the current machine list.
        Utility.MyData.MachineTools.Refresh()
        Dim bTooMuch As Boolean
        Dim gdp As DncFileTransferDataPoints
        Dim cdps As Cht7DayDataPointsSet
        Dim cdp As ChtByDaysDataPoints
        Dim ddp As DncFileTransferDataPoints
        Dim tdps As Cht7DayDataPointsSet
        Dim tdp As ChtByDaysDataPoints

        ' Only the first selected machine key is used; an empty list stops here with a message
        ' box.
        Dim strMachineSelection As List(Of String)
        strMachineSelection = Utility.Parameters.Filter.MachineSelectionObjectKeyList
        If strMachineSelection.Count = 0 Then
            sb.AppendLine("You did not specify a machine tool connection. Displaying this chart requires specifying a machine tool connection.")
            MsgBox(sb.ToString, MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing machine tool connection specification"
            Return Nothing
        End If
        mt = Utility.MyData.MachineTools.ItemByKey(strMachineSelection(0))
        If mt Is Nothing Then
            sb.AppendLine("The Machine Tool Connection that you specified when you requested this chart is not defined in the ZenvoRio database.")
            sb.AppendLine()
            sb.AppendFormat("Machine Tool Connection id = {0}", strMachineSelection(0))
            MsgBox(sb.ToString, MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Specified machine tool connection does not exist"
            Return Nothing
        End If
        strMachineSelection = Nothing
        ' 7-day path; when it ends in bTooMuch, control falls through to the 1-day block below.
        If Utility.Parameters.Filter.DisplayMode = ChartFilter.EDisplayMode.Normal_7Day Then
            gdp = BuildFileTransfersGetDataPoints(enmContent, mt, itemStatus, _
                   styleId, dtmUpdateTime, _
                   Utility.Parameters.Filter.GetShift)
            bTooMuch = False
            If gdp Is Nothing Then
                'cannot even build list so exit
                Return Nothing
            Else
                ' On Nothing, bTooMuch is set and the code moves to 1-day mode without asking the
                ' user.
                cdps = gdp.Make7DayDataPointsSet(dtmUpdateTime)
                If cdps Is Nothing Then
                    'we can draw a chart but not using this data (too much data in a single day
                    bTooMuch = True
                Else
                    ' Each day is checked against 400 points. Example: a day with 401 points
                    ' brings up the prompt, while 400 does not. OK stops checking and switches to
                    ' 1-day mode, and Cancel returns Nothing.
                    For Each cdp In cdps.DataPointsSet
                        If cdp.Points.Count > 400 Then
                            sb = New StringBuilder()
                            sb.AppendFormat("The time span {0} to {1} contains as many as {2} data points in a single day.", _
                                gdp.StartDate.ToString("f"), _
                                gdp.EndDate.ToString("f"), _
                                cdp.Points.Count)
                            sb.AppendLine()
                            sb.AppendLine()
                            sb.AppendFormat("This quantity of data is too large to display and update quickly in a 7-day chart.")
                            sb.AppendLine()
                            sb.AppendLine()
                            sb.AppendFormat("Do you want to try displaying the data for {0} separated by hour?", _
                                gdp.StartDate.ToString("D"))
                            Dim iGlobalMsgBoxResult As MsgBoxResult
                            ' DefaultButton2 makes Cancel the default answer.
                            iGlobalMsgBoxResult = MsgBox(sb.ToString, _
                                MsgBoxStyle.Question Or MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, _
                                "Too Much Data")
                            If iGlobalMsgBoxResult = MsgBoxResult.Cancel Then
                                Return Nothing
                            Else
                                bTooMuch = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If bTooMuch Then
                    ' Changes the shared filter, so the 1-day test just below is true in this same
                    ' call, and the caller's axis setup also follows the 1-day layout.
                    Utility.Parameters.Filter.UseSpecial1Day(gdp.StartDate)
                Else
                    Return cdps
                End If
            End If
        End If

        ' Runs when 1-day mode was already chosen or was just switched on above.
        If Utility.Parameters.Filter.DisplayMode = ChartFilter.EDisplayMode.Special_1Day Then
            ddp = BuildFileTransferGetDataPointSpecial(enmContent, mt, itemStatus, _
                        dtmUpdateTime, _
                        Utility.Parameters.Filter.GetShift)
            If Not ddp Is Nothing Then
                tdps = ddp.Make7DayDataPointsSet(dtmUpdateTime)
                If Not tdps Is Nothing Then
                    For Each tdp In tdps.DataPointsSet
                        ' Same 400-point limit, now per hour. OK leaves the loop and draws the
                        ' whole set anyway, without checking the remaining hours.
                        If tdp.Points.Count > 400 Then
                            sb = New StringBuilder()
                            sb.AppendFormat("The date {0} contains as many as {1} data points in a single hour.", _
                                ddp.StartDate.ToString("D"), _
                                tdp.Points.Count)
                            sb.AppendLine()
                            sb.AppendLine()
                            sb.AppendFormat("This quantity of data is too large to display and update quickly " & _
                                "in a 1-day 24-hour chart. The initial display, and each update to the " & _
                                "display as a result of zooming, unzooming, scrolling, selecting a data point, " & _
                                "or switching to or from 3D mode, could take several second to many minutes. ")
                            sb.AppendFormat("You may find it easier to use one of the printed reports 'Download History' reports.")
                            sb.AppendLine()
                            sb.AppendLine()
                            sb.AppendFormat("Do you still want to try to display this chart?")
                            Dim iGlobalMsgBoxResult As MsgBoxResult
                            iGlobalMsgBoxResult = MsgBox(sb.ToString, _
                                MsgBoxStyle.Question Or MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, _
                                "Still Too Much Data")
                            If iGlobalMsgBoxResult = MsgBoxResult.Cancel Then
                                Return Nothing
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' tdps may be Nothing if Make7DayDataPointsSet gave no set, which the caller
                ' reports as no data.
                Return tdps
            End If
        End If
        ' Reached when the 1-day reader returned Nothing or the filter is in neither mode.
        Return Nothing
    End Function


    ''' <summary>
    ''' Reads, in one query, every matching row for the machine that falls in or overlaps the 1-day
    ''' window, in timestamp order. The window comes from the StartDate and EndDate of the set
    ''' created with the OneDay style and the update time.
    ''' </summary>
    Private Function BuildFileTransferGetDataPointSpecial( _
                        ByVal enmContent As EFileTransferReportTypes, _
                        ByVal mt As MachineTool, _
                        ByVal itemStatus As ToolStripItem, _
                        ByVal dtmUpdateTime As DateTime, _
                        ByVal oShift As MEvShift) As DncFileTransferDataPoints
        Dim dtmCount As Date
        Dim ddps As DncFileTransferDataPoints
        ' Created first because its StartDate and EndDate bound the WHERE clause below.
        ddps = DncFileTransferDataPoints.Create(MEvDataPoints.StyleId.OneDay, dtmUpdateTime)
        Dim strSQLStatement As String
        Dim strBaseWhereClause As String
        strBaseWhereClause = "SELECT * FROM " & Utility.SQLDelimit(Me.TableName) & _
                    " WHERE " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.MachineId.ToString) & _
                    " = " & CStr(mt.Id)
        ' A fixed list of action ids: two for downloads, two for uploads, and all four for
        ' AllTransfers.
        Select Case enmContent
            Case EFileTransferReportTypes.Download
                strBaseWhereClause &= " AND " & _
                    "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.DownloadStartReceiving) & _
                    " OR " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.DownloadEndSuccessful) & _
                    ")"
            Case EFileTransferReportTypes.Upload
                strBaseWhereClause &= " AND " & _
                    "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.UploadEndSignaledNotCancelled) & _
                    " OR " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.UploadEndSuccessful) & _
                            ")"
            Case EFileTransferReportTypes.AllTransfers
                strBaseWhereClause &= " AND " & _
                    "(" & _
                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.DownloadStartReceiving) & " OR " & _
                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.DownloadEndSuccessful) & " OR " & _
                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.UploadEndSignaledNotCancelled) & " OR " & _
                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & " = " & CStr(DncFileHistoryRecord.EActionId.UploadEndSuccessful) & _
                            ")"
            ' None or any mixed flag value yields no query at all.
            Case Else
                Return Nothing
        End Select
        ' A row is taken if its timestamp lies in the window, or its transfer create time lies in
        ' it, or it was created by the window's end and stamped at or after its start. Example:
        ' created the evening before and stamped after the window ends passes only the third test,
        ' so transfers spanning the whole window are kept.
        strBaseWhereClause &= " AND (" & _
                "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " <= " & Utility.SQLDateTime(ddps.EndDate) & _
                    " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " >= " & Utility.SQLDateTime(ddps.StartDate) & _
                ")" & _
                " OR " & _
                "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " IS NOT NULL" & _
                    " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " <= " & Utility.SQLDateTime(ddps.EndDate) & _
                    " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " >= " & Utility.SQLDateTime(ddps.StartDate) & _
                ")" & _
                " OR " & _
                "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " IS NOT NULL" & _
                    " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " <= " & Utility.SQLDateTime(ddps.EndDate) & _
                    " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " >= " & Utility.SQLDateTime(ddps.StartDate) & _
                ")" & _
            ")"
        ' Timestamp order gives the set its points in time sequence.
        strBaseWhereClause &= " ORDER BY " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString)
        strSQLStatement = strBaseWhereClause

        ' The connection string comes from the history-database entry, and Using closes the
        ' connection even on an exception.
        Using oConn As New OleDbConnection(Utility.DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oConn.Open()
            With oConn.CreateCommand
                .CommandText = strSQLStatement
                Using oleReader As OleDbDataReader = .ExecuteReader
                    Dim iCount As Integer
                    iCount = 0
                    While oleReader.Read
                        iCount += 1
                        Dim dtmTemp As DateTime
                        dtmTemp = Date.Now
                        ' Progress text changes only when the clock value differs from the last
                        ' one shown.
                        If dtmTemp.Equals(dtmCount) = False Then
                            itemStatus.Text = "Read " & CStr(iCount) & " items"
                            dtmCount = dtmTemp
                        End If
                        'now need to calculate true start time, and true end time
                        Dim ddp As DncFileTransferDataPoint
                        ' Rows for which FetchDataPoint gives Nothing are skipped.
                        ddp = FetchDataPoint(oleReader, oShift)
                        If Not ddp Is Nothing Then
                            ddps.Add(ddp)
                        End If
                    End While
                End Using
            End With
        End Using

        Return ddps

    End Function


    ''' <summary>
    ''' Runs three queries on one connection. The first scans the newest rows before the window for
    ''' the last transfer id. The second reads every earlier row of that transfer, ordered by
    ''' Serial, and records the highest SerialPosition. The third reads rows in or overlapping the
    ''' window whose Serial is above that position. All rows from the second and third queries are
    ''' added to one set.
    ''' </summary>
    Private Function BuildFileTransfersGetDataPoints(ByVal enmContent As EFileTransferReportTypes, _
                                                ByVal mt As MachineTool, _
                        ByVal itemStatus As ToolStripItem, _
                        ByVal styleId As MEvDataPoints.StyleId, _
                        ByVal dtmUpdateTime As DateTime, _
                        ByVal oShift As MEvShift) As DncFileTransferDataPoints

        Dim dtmCount As Date
        Dim dtmCount2 As Date
        Dim dtmCount3 As Date
        Dim iCount As Integer
        iCount = 0
        Dim ptds As DncFileTransferDataPoints
        ' The set made here supplies the StartDate and EndDate used by every query below.
        ptds = DncFileTransferDataPoints.Create(styleId, dtmUpdateTime)
        Using oConn As New OleDbConnection(Utility.DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oConn.Open()

            'BEGIN LAST PART-BEFORE TIME WINDOW
            Dim strBaseWhereClause As String
            strBaseWhereClause = ""
            ' With no action condition the method returns an empty set, not Nothing; Using still
            ' closes the connection on this early return.
            If BuildFileTransferGetDataPointsWhereClauseActionIdCondition(enmContent, strBaseWhereClause) = False Then
                Return ptds
            End If

            Dim pfsId As String
            pfsId = ""
            Dim bFileIdTested As Boolean
            bFileIdTested = False
            Dim iSerialPosition As Integer
            iSerialPosition = 0  'includes not only file id but part name, laser file name, etc

            Dim strSQLStatement As String
            Using oCmd As OleDbCommand = oConn.CreateCommand

                Dim strSelectClause As String
                Dim strWhereClause As String
                Dim strOrderByClause As String

                'only interested in this history entry several steps before our entry
                '   we want last record for file start where file id = this file id but date < StartDate
                '   alternatively, if file id not defined, last record for file start where date < Start Time
                strSelectClause = "SELECT TOP 10 * FROM " & Utility.SQLDelimit(Me.TableName) & _
                                " WHERE " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.MachineId.ToString) & _
                                " = " & CStr(mt.Id)
                strSelectClause &= vbNewLine & strBaseWhereClause

                strWhereClause = vbNewLine & " AND (" & _
                                Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " < " & _
                                    Utility.SQLDateTime(ptds.StartDate) & _
                                ")"

                strOrderByClause = vbNewLine & " ORDER BY " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & _
                                    " DESC"
                strSQLStatement = strSelectClause & strWhereClause & strOrderByClause

                oCmd.CommandText = strSQLStatement
                'note we will stop reading when we have a history record with a file id
                Using oleReader As OleDbDataReader = oCmd.ExecuteReader
                    With oleReader
                        While Not bFileIdTested AndAlso .Read()
                            iCount += 1
                            Dim dtmTemp As DateTime
                            dtmTemp = Date.Now
                            If dtmTemp.Equals(dtmCount) = False Then
                                itemStatus.Text = "Read " & CStr(iCount) & " items"
                                dtmCount = dtmTemp
                            End If
                            Dim dfreg As DncFileTransferDataPoint
                            dfreg = FetchDataPoint(oleReader, oShift)
                            If Not dfreg Is Nothing Then
                                pfsId = dfreg.HistoryRecord.FileTransferId
                                ' Only a non-empty id counts, so rows without a transfer id keep
                                ' the scan going.
                                bFileIdTested = (pfsId.Length > 0)
                            End If
                        End While
                    End With
                End Using
            End Using
            'END OF PRE-ROUND-STOP

            If bFileIdTested Then
                'pfsId is last part file transfer start

                'BEGIN ROUND-START
                Using oCmd2 As OleDbCommand = oConn.CreateCommand
                    Dim strBaseWhereClause2 As String
                    Dim strSelectClause2 As String
                    Dim strOrderByClause2 As String
                    ' Limits the second query to rows before the window that belong to the
                    ' transfer found above.
                    strBaseWhereClause2 = vbNewLine & " AND (" & _
                                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " < " & Utility.SQLDateTime(ptds.StartDate) & _
                                    ")" & _
                                vbNewLine & " AND (" & _
                                    Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferId.ToString) & " = " & _
                                    Utility.SQLQuote(pfsId) & _
                                    ")"
                    Dim strSQLStatement2 As String

                    strSelectClause2 = "SELECT * FROM " & Utility.SQLDelimit(Me.TableName) & _
                                " WHERE " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.MachineId.ToString) & _
                                " = " & CStr(mt.Id)
                    ' Reuses the action-id condition built for the first query.
                    strSelectClause2 &= vbNewLine & strBaseWhereClause

                    strOrderByClause2 = vbNewLine & " ORDER BY " & _
                        Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Serial.ToString)
                    strSQLStatement2 = strSelectClause2 & strBaseWhereClause2 & strOrderByClause2

                    oCmd2.CommandText = strSQLStatement2
                    Using oleReader2 As OleDbDataReader = oCmd2.ExecuteReader
                        With oleReader2
                            'all entries SHOULD have the same time-stamp but not necessarily
                            '   in case same minute but different second
                            While .Read()
                                iCount += 1
                                Dim dtmTemp As DateTime
                                dtmTemp = Date.Now
                                If dtmTemp.Equals(dtmCount2) = False Then
                                    itemStatus.Text = "Read " & CStr(iCount) & " items"
                                    dtmCount2 = dtmTemp
                                End If
                                Dim dfreg As DncFileTransferDataPoint
                                dfreg = FetchDataPoint(oleReader2, oShift)
                                If Not dfreg Is Nothing Then
                                    ptds.Add(dfreg)
                                    ' Keeps the highest SerialPosition seen; it stays 0 when the
                                    ' second query did not run or added nothing.
                                    If iSerialPosition < dfreg.HistoryRecord.SerialPosition Then
                                        iSerialPosition = dfreg.HistoryRecord.SerialPosition
                                    End If
                                End If
                            End While
                        End With
                    End Using
                End Using
                'END OF ROUND-START

            End If

            Using oCmd3 As OleDbCommand = oConn.CreateCommand
                Dim strSelectClause3 As String
                Dim strWhereClause3 As String
                Dim strOrderByClause3 As String
                strSelectClause3 = "SELECT * FROM " & Utility.SQLDelimit(Me.TableName) & _
                                " WHERE " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.MachineId.ToString) & _
                                " = " & CStr(mt.Id)
                strSelectClause3 &= vbNewLine & strBaseWhereClause

                ' The third query's lower bound on Serial is the highest SerialPosition recorded
                ' by the second query.
                strWhereClause3 = vbNewLine & " AND " & _
                        Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Serial.ToString) & " > " & CStr(iSerialPosition)
                ' Same three-way window test as the 1-day query: stamped inside the window,
                ' created inside it, or created by its end and stamped at or after its start.
                strWhereClause3 &= vbNewLine & " AND (" & _
                    "(" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " <= " & Utility.SQLDateTime(ptds.EndDate) & _
                                vbNewLine & vbTab & vbTab & " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " >= " & Utility.SQLDateTime(ptds.StartDate) & _
                            ")" & _
                            vbNewLine & vbTab & " OR (" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " IS NOT NULL" & _
                                vbNewLine & vbTab & vbTab & " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " <= " & Utility.SQLDateTime(ptds.EndDate) & _
                                vbNewLine & vbTab & vbTab & " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " >= " & Utility.SQLDateTime(ptds.StartDate) & _
                            ")" & _
                            vbNewLine & vbTab & " OR (" & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " IS NOT NULL" & _
                                vbNewLine & vbTab & vbTab & " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.FileTransferCreateTime.ToString) & " <= " & Utility.SQLDateTime(ptds.EndDate) & _
                                vbNewLine & vbTab & vbTab & " AND " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & " >= " & Utility.SQLDateTime(ptds.StartDate) & _
                            "))"
                'this where clause means that the action is one that is part of the final filename choice, not 
                '   that we are looking for entries with that particular part or file name
                strOrderByClause3 = vbNewLine & " ORDER BY " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.DateTimeStamp.ToString) & _
                                        ", " & Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Serial.ToString)
                strSQLStatement = strSelectClause3 & strWhereClause3 & strOrderByClause3

                oCmd3.CommandText = strSQLStatement
                Using oleReader3 As OleDbDataReader = oCmd3.ExecuteReader
                    With oleReader3
                        While .Read()
                            iCount += 1
                            Dim dtmTemp As DateTime
                            dtmTemp = Date.Now
                            If dtmTemp.Equals(dtmCount3) = False Then
                                itemStatus.Text = "Read " & CStr(iCount) & " items"
                                dtmCount3 = dtmTemp
                            End If
                            Dim dfreg As DncFileTransferDataPoint
                            dfreg = FetchDataPoint(oleReader3, oShift)
                            If Not dfreg Is Nothing Then
                                ptds.Add(dfreg)
                            End If
                        End While
                    End With
                End Using
            End Using

            'END OF LAST PART IN-WINDOW
        End Using

        ' Returned even when empty; the caller then gets its per-day set from
        ' Make7DayDataPointsSet.
        Return ptds
    End Function

    ''' <summary>
    ''' Builds " AND (Action = n OR Action = m ...)" from the EActionId members selected by
    ''' enmContent and returns True. It returns False, leaving rstrCondition unchanged, when
    ''' enmContent is not one of the three report types or no member falls into the chosen groups.
    ''' </summary>
    Private Function BuildFileTransferGetDataPointsWhereClauseActionIdCondition(ByVal enmContent As EFileTransferReportTypes, _
            ByRef rstrCondition As String) As Boolean
        Dim bDownloadNeeded As Boolean
        bDownloadNeeded = False
        Dim bUploadNeeded As Boolean
        bUploadNeeded = False
        Select Case enmContent
            Case EFileTransferReportTypes.AllTransfers
                bDownloadNeeded = True
                bUploadNeeded = True
            Case EFileTransferReportTypes.Download
                bDownloadNeeded = True
            Case EFileTransferReportTypes.Upload
                bUploadNeeded = True
            Case Else
                Return False
        End Select

        Dim iCondition As DncFileHistoryRecord.EActionId
        Dim strWhereCondition As String
        strWhereCondition = ""
        Dim bSomethingAlreadyAdded As Boolean
        bSomethingAlreadyAdded = False
        Dim bActionIdRequired As Boolean
        ' Walks every defined EActionId value and keeps those whose number is in a chosen group.
        ' Example: Download keeps the defined members among 5, 15, 61 to 66, 69, 72, 73 and 75 to
        ' 79; a number in a range but not defined in the enum never appears.
        For Each iCondition In System.Enum.GetValues(GetType(DncFileHistoryRecord.EActionId))
            bActionIdRequired = False
            Select Case CInt(iCondition)
                Case 5, 15, 61 To 66, 69, 72, 73
                    bActionIdRequired = bDownloadNeeded
                Case 11, 14, 67, 68, 70, 71, 74
                    bActionIdRequired = bUploadNeeded
                ' This group is included for downloads, uploads and both.
                Case 75 To 79
                    bActionIdRequired = (bDownloadNeeded Or bUploadNeeded)
                Case Else
            End Select
            If bActionIdRequired Then
                ' The first condition gets no OR; each later one is put on a new indented line
                ' after OR.
                If bSomethingAlreadyAdded Then
                    strWhereCondition &= vbNewLine & vbTab & " OR "
                Else
                    bSomethingAlreadyAdded = True
                End If
                ' CStr on an enum value yields its number, so the SQL compares the Action column
                ' with integers.
                strWhereCondition &= Utility.SQLDelimit(DncFileHistoryRecord.EDbFields.Action.ToString) & _
                            " = " & CStr(iCondition)
            End If
        Next
        If strWhereCondition.Length > 0 Then
            rstrCondition = " AND (" & strWhereCondition & ")"
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reads the reader's current row into a history record and wraps it as an uncategorized point
    ''' for the given shift; it never calls Read itself, so callers must have advanced the reader.
    ''' </summary>
    Private Function FetchDataPoint(ByVal oReader As OleDbDataReader, ByVal oShift As MEvShift) As DncFileTransferDataPoint
        Dim fhr As DncFileHistoryRecord
        fhr = DncFileHistoryRecord.ReadFromDataRecord(oReader)
        Return DncFileTransferDataPoint.CreateUncategorized(fhr, oShift)
    End Function

    ''' <summary>
    ''' Gives the names "span0", "span1" and so on; the chart code both creates and looks up series
    ''' by these names, so both must use this function.
    ''' </summary>
    Private Shared Function SpanName(ByVal intIndex As Integer) As String
        Return "span" & CStr(intIndex)
    End Function
    ''' <summary>
    ''' Gives names in the same pattern as SpanName, with the prefix "instant".
    ''' </summary>
    Private Shared Function InstantName(ByVal intIndex As Integer) As String
        Return "instant" & CStr(intIndex)
    End Function

End Class
