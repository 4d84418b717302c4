Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports Sf703ToolsCommon

''' <summary>
''' The rules the chart jobs rest on: relative time spans, shifts across midnight, consolidated
''' sessions and gaps in the data.
''' </summary>
<Collection("Utility")>
Public Class ChartRulesTests

    Private Shared Function SevenDayChart(ByVal strMachine As String, ByVal strItem As String, Optional ByVal strMore As String = "", Optional ByVal strFolder As String = Nothing, Optional ByVal rtb As RichTextBox = Nothing) As Chart
        Dim c As Chart = ChartTests.NewChart()
        ChartTests.Open(ChartParameters.EChartType.Machine7Day, ChartTests.Filter(strMachine, strItem, strMore), strFolder)
        Utility.MyData.MachineEventHandler.DataRecords.BuildByDaysChartRun(New ToolStripStatusLabel, New ToolStripStatusLabel, c, SeriesChartType.StackedBar, Nothing, ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine, ChartTests.UpdateTime, If(rtb, New RichTextBox), Utility.Parameters.Filter.GetShift)
        Return c
    End Function

    ''' <summary>
    ''' Start and end of a relative span, read when the command file is parsed (weeks start on
    ''' Sunday, the fiscal year in January, as configured by default).
    ''' </summary>
    Private Shared Function Span(ByVal strChoice As String, Optional ByVal strStyle As String = "Calendar") As Date()
        Dim p As ChartParameters = ChartTests.Open(ChartParameters.EChartType.Machine7Day, ChartTests.Filter("K:1", "K:1", "<TimeSpan Choice='" & strChoice & "' YearQuarterMonthStyle='" & strStyle & "'/>"))
        Return {p.EffectiveStartDate, p.EffectiveEndDate}
    End Function

    <Fact>
    Public Sub RelativeTimeSpans()
        Dim dtmWeek As Date = Today.AddDays(-Today.DayOfWeek)
        Dim dtmMonth As New Date(Today.Year, Today.Month, 1)
        Assert.Equal({Today.AddDays(-1), Today}, Span("Yesterday"))
        Assert.Equal({dtmWeek.AddDays(-7), dtmWeek}, Span("LastWeek"))
        Assert.Equal({dtmWeek.AddDays(-364), dtmWeek}, Span("Last52Weeks"))
        Assert.Equal({dtmMonth.AddMonths(-12), dtmMonth}, Span("Last12Months"))
        Assert.Equal({New Date(Today.Year, ((Today.Month - 1) \ 3) * 3 + 1, 1), Nothing}, Span("ThisQuarter"))
        Assert.Equal({New Date(Today.Year - 1, 1, 1), New Date(Today.Year, 1, 1)}, Span("LastYear", "Fiscal"))
    End Sub

    <Fact>
    Public Sub ShiftAcrossMidnight()
        Dim c As Chart = SevenDayChart("K:1", "K:1", "<TimeShift SpansMidnight='1'><Start Enabled='1'>22:00:00</Start><End Enabled='1'>06:00:00</End></TimeShift>")
        Assert.Equal("Shift: 22:00:00 to 06:00:00", Utility.Parameters.Filter.GetShift.ToTitleText)
        ' Monday: idle until 07:00 and after 15:45, so the shift holds 6 + 2 hours of idle time.
        Assert.Equal("06:00:00 [Idle]|00:00:00 [Cycle]|00:00:00 [Idle]|00:00:00 [Cycle]|00:00:00 [Idle]|00:00:00 [Cycle]|02:00:00 [Idle]", ChartTests.Bar(c, 0))
    End Sub

    <Fact>
    Public Sub BackToBackSessionsConsolidate()
        Dim strFolder As String = SampleDb.Create()
        ' Router-03, Tuesday: 08:00 to 09:00 and 09:00 to 10:00 with no idle time between.
        ChartTests.ExecuteHistory(strFolder, "INSERT INTO [MachEv2] ([Id], [DataItemNumber], [ConnectionId], [DateTimeStamp], [ValueTypeId], [ValueRoleId], [IdleTimeStartTime], [ElapsedTimeStartTime], [SerialNumber]) VALUES " &
                                  "(901, 101, 3, '2026-12-08 09:00:00', 1, 5, '2026-12-08 08:00:00', '2026-12-08 08:00:00', '9001'), " &
                                  "(902, 101, 3, '2026-12-08 10:00:00', 1, 5, '2026-12-08 09:00:00', '2026-12-08 09:00:00', '9002')")
        Dim c As Chart = SevenDayChart("K:3", "K:1", "", strFolder)
        Assert.Equal("08:00:00 [No Data]|02:00:00 [Cycle+]|14:00:00 [No Data]", ChartTests.Bar(c, 1))
        Dim p As ChtByDaysDataPoint = CType(c.Series(1).Points(1).Tag, ChtByDaysDataPoint)
        Assert.Single(p.BaseDataPoints.Points.Single.ConsolidatedPoints)

        ' Monday 23:00 to Tuesday 01:00 and on to 02:00: each day's bar counts only its own part.
        strFolder = SampleDb.Create()
        ChartTests.ExecuteHistory(strFolder, "INSERT INTO [MachEv2] ([Id], [DataItemNumber], [ConnectionId], [DateTimeStamp], [ValueTypeId], [ValueRoleId], [IdleTimeStartTime], [ElapsedTimeStartTime], [SerialNumber], [UtilizationRoleId]) VALUES " &
                                  "(901, 101, 3, '2026-12-08 01:00:00', 1, 5, '2026-12-07 23:00:00', '2026-12-07 23:00:00', '9001', 1), " &
                                  "(902, 101, 3, '2026-12-08 02:00:00', 1, 5, '2026-12-08 01:00:00', '2026-12-08 01:00:00', '9002', 1)")
        Dim rtb As New RichTextBox
        c = SevenDayChart("K:3", "K:1", "", strFolder, rtb)
        Assert.Equal("02:00:00 [Cycle+]|22:00:00 [No Data]", ChartTests.Bar(c, 1))
        Assert.Contains("Production: 03:00:00", rtb.Text)
    End Sub

    <Fact>
    Public Sub MissingDataGaps()
        Dim strFolder As String = SampleDb.Create()
        ' Without Mill-01's Monday Down state (12:00 to 13:00) that hour is missing.
        ' Without Wednesday's states (80 to 87) the whole day is missing, once.
        ChartTests.ExecuteHistory(strFolder, "DELETE FROM [MachEv2] WHERE [Id] = 69 OR [Id] BETWEEN 80 AND 87")
        Dim c As Chart = SevenDayChart("K:1", "K:2", "", strFolder)
        Assert.Equal("00:30:00 [Setup]|07:00:00 [Missing]|04:30:00 [Running]|01:00:00 [Missing]|03:00:00 [Running]|08:00:00 [Missing]", ChartTests.Bar(c, 0))
        Assert.Equal("00:00:00 [Missing]", ChartTests.Bar(c, 2))
    End Sub

End Class
