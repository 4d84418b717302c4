Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports Sf703ToolsCommon

''' <summary>
''' The chart jobs on the sample databases (week 2026-12-07 .. 2026-12-13; Mill-01 = K:1,
''' Lathe-02 = K:2; data items Cycle = K:1 (sessions), Machine State = K:2 (states)), read back
''' from the chart stand-in.
''' </summary>
<Collection("Utility")>
Public Class ChartTests

    ''' <summary>
    ''' The update time handed to every chart run; it is fixed at the last evening of the sample
    ''' week, so bar lengths and totals never depend on the clock of the machine running the tests.
    ''' </summary>
    Friend Shared ReadOnly UpdateTime As Date = #12/13/2026 11:00:00 PM#

    ''' <summary>
    ''' Builds the Report3Filter XML, with one Machine element per comma-separated machine key and
    ''' one DataItem element per item key, then strMore inserted as is; for example,
    ''' Filter("K:1,K:2", "K:1") gives two Machine elements and one DataItem. Keys are put between
    ''' single quotes without escaping, so they must not contain quotes or commas.
    ''' </summary>
    Friend Shared Function Filter(ByVal strMachines As String, ByVal strItems As String, Optional ByVal strMore As String = "") As String
        Dim sb As New Text.StringBuilder("<Report3Filter><MachineSelection Enabled='1'>")
        For Each s As String In strMachines.Split(","c)
            sb.AppendFormat("<Machine Key='{0}'/>", s)
        Next
        sb.Append("</MachineSelection><EventDataItem Enabled='1'>")
        For Each s As String In strItems.Split(","c)
            sb.AppendFormat("<DataItem Key='{0}'/>", s)
        Next
        ' strMore must be a well-formed XML fragment, such as a TimeSpan or TimeShift element,
        ' because it lands directly inside the root element.
        Return sb.Append("</EventDataItem>").Append(strMore).Append("</Report3Filter>").ToString
    End Function

    ''' <summary>
    ''' Writes a command file of the given chart type, parses it and stores the result in the shared
    ''' Utility.Parameters, which every later chart run and Utility.MyData read; Open must therefore
    ''' come before each build, and it opens a fresh sample database folder when none is given.
    ''' </summary>
    Friend Shared Function Open(ByVal enmType As ChartParameters.EChartType, ByVal strFilter As String, Optional ByVal strFolder As String = Nothing) As ChartParameters
        If strFolder Is Nothing Then strFolder = SampleDb.Create()
        Utility.Parameters = ChartParameters.Parse(SampleDb.WriteCommandFile(strFolder, enmType, strFilter))
        Return Utility.Parameters
    End Function

    ''' <summary>
    ''' Each chart starts with one area, named Main, and no series or legends; the build runs add
    ''' those.
    ''' </summary>
    Friend Shared Function NewChart() As Chart
        Dim c As New Chart
        c.ChartAreas.Add("Main")
        Return c
    End Function

    ''' <summary>
    ''' The tool tips of one bar, series by series: "07:00:00 [Idle]|02:30:00 [Cycle]|...".
    ''' </summary>
    Friend Shared Function Bar(ByVal c As Chart, ByVal intBar As Integer) As String
        ' Reads point intBar of every series and joins their tool tips, skipping tips ending in
        ' "[]" (no category at that bar); every series needs at least intBar + 1 points, or
        ' Points(intBar) throws.
        Return String.Join("|", c.Series.Where(Function(s) Not s.Points(intBar).ToolTip.EndsWith("[]")).Select(Function(s) s.Points(intBar).ToolTip))
    End Function

    Friend Shared Function Legend(ByVal c As Chart) As String
        ' Lists the custom item names of the legend called Categories; it throws when the run
        ' added no such legend.
        Return String.Join(",", c.Legends("Categories").CustomItems.Select(Function(i) i.Name))
    End Function

    ''' <summary>
    ''' Runs the by-days build as a stacked bar chart, with throwaway status labels, the shared
    ''' UpdateTime and the shift of the current filter; the tests ignore the returned point.
    ''' </summary>
    Private Shared Function ByDays(ByVal enmType As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId, ByVal c As Chart, ByVal rtb As RichTextBox) As DataPoint
        Return Utility.MyData.MachineEventHandler.DataRecords.BuildByDaysChartRun(New ToolStripStatusLabel, New ToolStripStatusLabel, c, SeriesChartType.StackedBar, Nothing, enmType, UpdateTime, rtb, Utility.Parameters.Filter.GetShift)
    End Function

    ''' <summary>
    ''' The smallest details pane: a label and a rich text box, each created once per instance,
    ''' which the utilization run fills with its title and summary text.
    ''' </summary>
    Private Class DetailsPane
        Implements IDetailsTextPane
        Public ReadOnly Property MyLabel As New Label Implements IDetailsTextPane.MyLabel
        Public ReadOnly Property MyRTB As New RichTextBox Implements IDetailsTextPane.MyRTB
    End Class

    ''' <summary>
    ''' Runs SQL on the sample History database, or on the one strDb names.
    ''' </summary>
    Friend Shared Sub ExecuteHistory(ByVal strFolder As String, ByVal strSql As String, Optional ByVal strDb As String = "History")
        ' Opens the SQLite file strDb.db in the folder, so "Primary" reaches the other sample
        ' database. The connection is closed before returning, so the change is in the file before
        ' the next chart run reads it.
        Using cnn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & IO.Path.Combine(strFolder, strDb & ".db") & ";Version=3")
            cnn.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = cnn.CreateCommand()
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the file-transfer chart from a new record set, using the current Utility.Parameters;
    ''' enmContent picks downloads, uploads or all transfers.
    ''' </summary>
    Friend Shared Function FileTransfers(ByVal enmContent As DncFileHistoryRecords.EFileTransferReportTypes) As Chart
        Dim c As Chart = NewChart()
        Call New DncFileHistoryRecords().Build7DayChartFileTransfer(enmContent, New ToolStripStatusLabel, New ToolStripStatusLabel, c, SeriesChartType.StackedBar, Nothing, UpdateTime)
        Return c
    End Function

    Friend Shared Function Utilization(ByVal pane As IDetailsTextPane) As Chart
        Dim c As Chart = NewChart()
        ' The pane may be Nothing when a test reads only the series, as ShiftClipsTheCharts does.
        Utility.MyData.MachineEventHandler.DataRecords.BuildUtilizationChartRun(New ToolStripStatusLabel, New ToolStripStatusLabel, c, pane, SeriesChartType.StackedBar100, Nothing, MEvDataRecords.BuildSummaryChartType.PrimaryOnly, UpdateTime)
        Return c
    End Function

    <Fact>
    Public Sub ReadChartCommandFile()
        Dim strFolder As String = SampleDb.Create()
        ' The custom span combines StartDate and StartTime into the start (08 Dec 06:00); an
        ' EndDate given without a time means that date's midnight.
        Dim p As ChartParameters = Open(ChartParameters.EChartType.Machine1DayDetails, Filter("K:1,K:2", "K:1", "<TimeSpan Choice='Custom'><StartDate Enabled='1'>2026-12-08</StartDate><StartTime Enabled='1'>06:00:00</StartTime><EndDate Enabled='1'>2026-12-09</EndDate></TimeSpan>"), strFolder)
        Assert.Equal("SuiteCharts 1-Day Details Report", p.WindowTitle)
        Assert.Equal(SeriesChartType.StackedBar, p.PreferredSeriesChartType)
        Assert.Equal(SampleDb.HistoryConnectionString(strFolder), p(DbConfiguration.EDbTypeId.HistoryDb))
        Assert.Equal({"K:1", "K:2"}, p.Filter.MachineSelectionObjectKeyList)
        Assert.Equal("Cycle", p.Filter.GetEventDataItemObject.ItemName)
        Assert.Equal(#12/8/2026 6:00:00 AM#, p.EffectiveStartDate)
        Assert.Equal(#12/9/2026#, p.EffectiveEndDate)
        Assert.False(p.IsTimespanRelativeOrStillOpen)

        ' Relative spans, by calendar and by fiscal year (the configured year starts in January).
        Dim dtmThisMonth As New Date(Today.Year, Today.Month, 1)
        ' LastMonth gives the same span in both styles because the configured year starts in
        ' January; if today were in March, the span would run from 1 Feb to 1 Mar.
        For Each strStyle As String In {"Calendar", "Fiscal"}
            p = Open(ChartParameters.EChartType.Machine7Day, Filter("K:1", "K:1", "<TimeSpan Choice='LastMonth' YearQuarterMonthStyle='" & strStyle & "'/>"))
            Assert.Equal(dtmThisMonth.AddMonths(-1), p.EffectiveStartDate)
            Assert.Equal(dtmThisMonth, p.EffectiveEndDate)
            Assert.True(p.IsTimespanRelativeOrStillOpen)
        Next

        ' An unknown chart type or a missing connection string makes the file invalid.
        Dim strFile As String = SampleDb.WriteCommandFile(strFolder, ChartParameters.EChartType.MachineUtilization, Nothing)
        ' An unknown chart type name in the file makes Parse return Nothing rather than throw.
        IO.File.WriteAllText(strFile, IO.File.ReadAllText(strFile).Replace("MachineUtilization", "MachineWeekly"))
        Assert.Null(ChartParameters.Parse(strFile))
        strFile = SampleDb.WriteCommandFile(strFolder, ChartParameters.EChartType.MachineUtilization, Nothing)
        ' Renaming the element removes the History connection string, which also makes Parse
        ' return Nothing.
        IO.File.WriteAllText(strFile, IO.File.ReadAllText(strFile).Replace("<HistoryConnectionString>", "<X>").Replace("</HistoryConnectionString>", "</X>"))
        Assert.Null(ChartParameters.Parse(strFile))
    End Sub

    <Fact>
    Public Sub SevenDayChartOfOneMachine()
        Dim c As Chart = NewChart()
        Dim rtb As New RichTextBox
        Open(ChartParameters.EChartType.Machine7Day, Filter("K:1", "K:1"))
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine, c, rtb)
        ' One point per day of the week; X values are OLE Automation dates, so point 0 is Monday 7
        ' Dec.
        Assert.Equal(7, c.Series(0).Points.Count)
        Assert.Equal(#12/7/2026#.ToOADate, c.Series(0).Points(0).XValue)
        ' Monday's tool tips add up to a full day: 7 + 2.5 + 0.5 + 2 + 1 + 2.75 + 8.25 = 24 hours.
        Assert.Equal("07:00:00 [Idle]|02:30:00 [Cycle]|00:30:00 [Idle]|02:00:00 [Cycle]|01:00:00 [Idle]|02:45:00 [Cycle]|08:15:00 [Idle]", Bar(c, 0))
        Assert.Equal("08:00:00 [Idle]|03:00:00 [Cycle]|13:00:00 [No Data]", Bar(c, 5))
        Assert.Equal("No Data,Idle,Cycle", Legend(c))
        Assert.Equal(1.0, c.Series(0).Points(6).YValues(0))
        ' Production 1.15:25:00 is 141900 s of the 604800 s week, 23.462%; the idle share, 462900
        ' s, makes up the rest.
        Assert.Equal("From 12/07/2026 00:00:00 to 12/14/2026 00:00:00" & vbLf & "Production: 1.15:25:00 (23.462%)" & vbLf & "Idle/No Data: 5.08:35:00 (76.538%)" & vbLf, rtb.Text.Replace(vbCr, ""))

        c = NewChart()
        ' The same rich text box is reused, so later text is checked with Contains rather than
        ' equality.
        Open(ChartParameters.EChartType.Machine7Day, Filter("K:1", "K:2"))
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine, c, rtb)
        Assert.Equal("07:00:00 [Missing]|00:30:00 [Setup]|04:30:00 [Running]|01:00:00 [Down]|03:00:00 [Running]|08:00:00 [Missing]", Bar(c, 1))
        Assert.Equal("Running,Setup,Down,Missing", Legend(c))
        ' Information 2.04:00:00 is 52 hours, 187200 s; 187200 / 604800 = 30.952%.
        Assert.Contains("Information: 2.04:00:00 (30.952%)", rtb.Text)
    End Sub

    <Fact>
    Public Sub OneDaySummaryAndDetails()
        Dim span As String = "<TimeSpan Choice='Custom'><StartDate Enabled='1'>2026-12-08</StartDate></TimeSpan>"
        Dim c As Chart = NewChart()
        Dim rtb As New RichTextBox
        Open(ChartParameters.EChartType.Machine1DaySummary, Filter("K:1,K:2", "K:1", span))
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DaySummaryNMachines, c, rtb)
        ' Axis labels carry each machine's production for the day: 7.25 / 24 = 30.208% for Mill-01
        ' and 9 / 24 = 37.5% for Lathe-02.
        Assert.Equal({"Mill-01" & vbLf & "07:15:00 (30.208%)", "Lathe-02" & vbLf & "09:00:00 (37.5%)"}, c.Series(0).Points.Select(Function(p) p.AxisLabel.Replace(vbCr, "")))
        ' Lathe-02's bar covers the whole day: 6.5 + 4.5 + 1 + 4.5 + 7.5 = 24 hours.
        Assert.Equal("06:30:00 [Idle]|04:30:00 [Cycle]|01:00:00 [Idle]|04:30:00 [Cycle]|07:30:00 [Idle]", Bar(c, 1))

        c = NewChart()
        Open(ChartParameters.EChartType.Machine1DayDetails, Filter("K:1", "K:1", span))
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine, c, rtb)
        Assert.Equal({"Mill-01" & vbLf & "07:15:00 (30.208%)", "Cycle" & vbLf & "07:15:00 (30.208%)"}, c.Series(0).Points.Select(Function(p) p.AxisLabel.Replace(vbCr, "")))
        ' With one data item selected, the item's bar repeats the machine's bar.
        Assert.Equal(Bar(c, 0), Bar(c, 1))
        Assert.StartsWith("Mill-01" & vbLf & "From 12/08/2026 00:00:00 to 12/09/2026 00:00:00", rtb.Text.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub MachineUtilizationChart()
        Dim pane As New DetailsPane
        Open(ChartParameters.EChartType.MachineUtilization, Filter("K:1,K:2", "K:1"))
        Dim c As Chart = Utilization(pane)
        Assert.Equal({"No Data", "OFFLine", "Production", "Production Cycle", "Session Cycle", "Cycle: Set", "Cycle: Running"}, c.Series.Select(Function(s) s.Name))
        Assert.Equal({"Lathe-02", "Mill-01"}, c.Series("Cycle: Running").Points.Select(Function(p) p.AxisLabel))
        ' Points come in name order (Lathe-02 before Mill-01), not key order; Mill-01's 141900 s
        ' equals the 1.15:25:00 of production on the 7-day chart.
        Assert.Equal({244800.0, 141900.0}, c.Series("Cycle: Running").Points.Select(Function(p) p.YValues(0)))
        ' Mill-01's 133200 s of No Data is the 1.13:00:00 shown in the pane text.
        Assert.Equal({3600.0, 133200.0}, c.Series("No Data").Points.Select(Function(p) p.YValues(0)))
        Assert.Equal("Summary Details", pane.MyLabel.Text)
        Assert.Contains("Machine: Mill-01" & vbLf & "No Data: 1.13:00:00 (count = 1)" & vbLf & "Cycle: Set: 3.19:35:00 (count = 16)" & vbLf & "Cycle: Running: 1.15:25:00 (count = 17)", pane.MyRTB.Text.Replace(vbCr, ""))
    End Sub

    ''' <summary>
    ''' A data item that is neither session nor state gives no bars and no columns: the 1-day and
    ''' utilization runs end with no data and leave the chart empty.
    ''' </summary>
    <Fact>
    Public Sub DataItemNeitherSessionNorStateGivesNoChart()
        ' Both 1-day layouts use the same summary command file; K:3 is the data item that is
        ' neither session nor state.
        For Each enmType As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId In {ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DaySummaryNMachines, ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine}
            Dim c As Chart = NewChart()
            Open(ChartParameters.EChartType.Machine1DaySummary, Filter("K:1,K:2", "K:3"))
            ByDays(enmType, c, New RichTextBox)
            Assert.Empty(c.Series)
        Next
        Open(ChartParameters.EChartType.MachineUtilization, Filter("K:1,K:2", "K:3"))
        Assert.Empty(Utilization(Nothing).Series)
    End Sub

    <Fact>
    Public Sub DncFileTransferChart()
        Dim strFolder As String = SampleDb.Create()
        Open(ChartParameters.EChartType.DncFileDownload, Filter("K:1", "K:1"), strFolder)
        Dim c As Chart = FileTransfers(DncFileHistoryRecords.EFileTransferReportTypes.Download)
        ' The 7-day transfer chart has one point per day in its first series, span0.
        Assert.Equal(7, c.Series("span0").Points.Count)
        Assert.Equal("06:49:40 [No Transfer]|00:02:20 [Download This Memory]|17:08:00 [No Transfer]", Bar(c, 0))
        Assert.Equal("15:49:00 [No Transfer]|00:01:00 [Upload This]|08:10:00 [No Transfer]", Bar(FileTransfers(DncFileHistoryRecords.EFileTransferReportTypes.Upload), 1))
        Assert.Equal("06:49:40 [No Transfer]|00:02:20 [Download This Memory]|08:57:00 [No Transfer]|00:01:00 [Upload This]|08:10:00 [No Transfer]", Bar(FileTransfers(DncFileHistoryRecords.EFileTransferReportTypes.AllTransfers), 4))

        ' 401 downloads on Monday evening are too many for the 7-day chart: it shows Monday by hour.
        ExecuteHistory(strFolder, "WITH RECURSIVE n(i) AS (SELECT 0 UNION ALL SELECT i + 1 FROM n WHERE i < 400) " &
                       "INSERT INTO [LogDncFiles] ([MachineId], [Action], [DateTimeStamp], [FileTransferCreateTime], [FileTransferId]) " &
                       "SELECT 1, 15, datetime('2026-12-07 17:00:30', '+' || i || ' minutes'), datetime('2026-12-07 17:00:00', '+' || i || ' minutes'), 'X' || i FROM n")
        ' After the 401 extra downloads, rebuilding switches the filter's display mode to
        ' Special_1Day, so the chart shows Monday hour by hour.
        c = FileTransfers(DncFileHistoryRecords.EFileTransferReportTypes.Download)
        Assert.Equal(ChartFilter.EDisplayMode.Special_1Day, Utility.Parameters.Filter.DisplayMode)
        Assert.Equal(24, c.Series("span0").Points.Count)
        ' Point 6 is the 06:00 hour, and its tool tips add up to one hour: 49:40 + 2:20 + 8:00.
        Assert.Equal(#12/7/2026 6:00:00 AM#.ToOADate, c.Series("span0").Points(6).XValue)
        Assert.Equal("00:49:40 [No Transfer]|00:02:20 [Download This Memory]|00:08:00 [No Transfer]", Bar(c, 6))
        Assert.Equal(120, c.Series.Count)
    End Sub

    <Fact>
    Public Sub ShiftClipsTheCharts()
        Open(ChartParameters.EChartType.Machine7Day, Filter("K:1,K:2", "K:1", "<TimeShift><Start Enabled='1'>06:00:00</Start><End Enabled='1'>14:00:00</End></TimeShift>"))
        Dim c As Chart = NewChart()
        Dim rtb As New RichTextBox
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine, c, rtb)
        ' With the 06:00 to 14:00 shift, Monday's bar holds only the 8 shift hours: 1 + 2.5 + 0.5
        ' + 2 + 1 + 1 + 0.
        Assert.Equal("01:00:00 [Idle]|02:30:00 [Cycle]|00:30:00 [Idle]|02:00:00 [Cycle]|01:00:00 [Idle]|01:00:00 [Cycle]|00:00:00 [Idle]", Bar(c, 0))
        ' Shares are taken over the time in shift: seven 8-hour shifts are 56 h, 201600 s, and
        ' production of 1.06:40:00 (110400 s) is 54.762%; 56 h in shift plus 112 h out of shift
        ' make up the 168-hour week.
        Assert.Contains("Shift: 06:00:00 to 14:00:00" & vbLf & "Production: 1.06:40:00 (54.762%)" & vbLf & "Idle/No Data: 1.01:20:00 (45.238%)" & vbLf & "Time in Shift: 2.08:00:00" & vbLf & "Time out of Shift: 4.16:00:00", rtb.Text.Replace(vbCr, ""))
        ' The transfer chart is clipped by the same shift: Monday's tips add up to 8 hours.
        Assert.Equal("00:49:40 [No Transfer]|00:02:20 [Download This Memory]|07:08:00 [No Transfer]", Bar(FileTransfers(DncFileHistoryRecords.EFileTransferReportTypes.Download), 0))
        ' Each machine's utilization adds up to seven shifts of 8 hours.
        c = Utilization(Nothing)
        ' Point 0 and point 1 are the two machines; summing every series at one point gives 7 × 8
        ' × 3600 = 201600 s, the total shift time of the week.
        Assert.Equal(7 * 8 * 3600.0, c.Series.Sum(Function(s) s.Points(0).YValues(0)))
        Assert.Equal(7 * 8 * 3600.0, c.Series.Sum(Function(s) s.Points(1).YValues(0)))
    End Sub

End Class
