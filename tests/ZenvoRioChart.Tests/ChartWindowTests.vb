Imports System.Windows.Forms.DataVisualization.Charting
Imports Sf703ToolsCommon
Imports ZenvoRioChart

''' <summary>
''' The chart program's start on the sample databases (week 2026-12-07 .. 2026-12-13), and the
''' session data point type it builds on.
''' </summary>
Public Class ChartWindowTests

    ''' <summary>
    ''' The window's load logic, run on the window that the start makes from a command file: the
    ''' utilization chart of Mill-01 and Lathe-02 (its details text is ChartTests' job).
    ''' </summary>
    <Fact>
    Public Sub CommandFileFillsTheChart()
        Dim strFile As String = SampleDb.WriteCommandFile(SampleDb.Create(), ChartParameters.EChartType.MachineUtilization,
            "<Report3Filter><MachineSelection Enabled='1'><Machine Key='K:1'/><Machine Key='K:2'/></MachineSelection>" &
            "<EventDataItem Enabled='1'><DataItem Key='K:1'/></EventDataItem>" &
            "<TimeSpan Choice='Custom'><StartDate Enabled='1'>2026-12-07</StartDate><EndDate Enabled='1'>2026-12-14</EndDate></TimeSpan></Report3Filter>")
        Using w As ChartWindow = ChartWindow.Open(strFile)
            w.BuildChart()
            Assert.Equal("SuiteCharts Utilization Report", w.Text)
            Dim s As Series = w.MyChart.Series("Cycle: Running")
            Assert.Equal(SeriesChartType.StackedBar100, s.ChartType)
            Assert.Equal({"Lathe-02", "Mill-01"}, s.Points.Select(Function(p) p.AxisLabel).ToArray())
            Assert.True(s.Points.All(Function(p) p.YValues(0) > 0))
        End Using
    End Sub

    <Fact>
    Public Sub CreateCategorizedSessionDataPoint()
        ' Records come only from the database; Create only hands this one on.
        Dim r As MEvDataRecord = Activator.CreateInstance(GetType(MEvDataRecord), True)
        Dim cats As New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.NamedCategory)
        cats.AddCategoryOther(1, "Idle", Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows)
        Dim dp As XMEvSessionDataPointCategorized = XMEvSessionDataPointCategorized.Create(r, MEvShift.CreateNoShift, cats(0))
        Assert.Same(r, dp.EvDataRecord)
        Assert.Same(cats(0), dp.Category)
        Assert.Null(XMEvSessionDataPointCategorized.Create(Nothing, MEvShift.CreateNoShift, cats(0)))
        Assert.Null(XMEvSessionDataPointCategorized.Create(r, MEvShift.CreateNoShift, Nothing))
    End Sub

End Class
