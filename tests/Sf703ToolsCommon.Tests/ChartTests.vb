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

    Friend Shared ReadOnly UpdateTime As Date = #12/13/2026 11:00:00 PM#

    Friend Shared Function Filter(ByVal strMachines As String, ByVal strItems As String, Optional ByVal strMore As String = "") As String
        Dim sb As New Text.StringBuilder("<Report3Filter><MachineSelection Enabled='1'>")
        For Each s As String In strMachines.Split(","c)
            sb.AppendFormat("<Machine Key='{0}'/>", s)
        Next
        sb.Append("</MachineSelection><EventDataItem Enabled='1'>")
        For Each s As String In strItems.Split(","c)
            sb.AppendFormat("<DataItem Key='{0}'/>", s)
        Next
        Return sb.Append("</EventDataItem>").Append(strMore).Append("</Report3Filter>").ToString
    End Function

    Friend Shared Function Open(ByVal enmType As ChartParameters.EChartType, ByVal strFilter As String, Optional ByVal strFolder As String = Nothing) As ChartParameters
        If strFolder Is Nothing Then strFolder = SampleDb.Create()
        Utility.Parameters = ChartParameters.Parse(SampleDb.WriteCommandFile(strFolder, enmType, strFilter))
        Return Utility.Parameters
    End Function

    Friend Shared Function NewChart() As Chart
        Dim c As New Chart
        c.ChartAreas.Add("Main")
        Return c
    End Function

    ''' <summary>
    ''' The tool tips of one bar, series by series: "07:00:00 [Idle]|02:30:00 [Cycle]|...".
    ''' </summary>
    Friend Shared Function Bar(ByVal c As Chart, ByVal intBar As Integer) As String
        Return String.Join("|", c.Series.Where(Function(s) Not s.Points(intBar).ToolTip.EndsWith("[]")).Select(Function(s) s.Points(intBar).ToolTip))
    End Function

    Friend Shared Function Legend(ByVal c As Chart) As String
        Return String.Join(",", c.Legends("Categories").CustomItems.Select(Function(i) i.Name))
    End Function

    Private Shared Function ByDays(ByVal enmType As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId, ByVal c As Chart, ByVal rtb As RichTextBox) As DataPoint
        Return Utility.MyData.MachineEventHandler.DataRecords.BuildByDaysChartRun(New ToolStripStatusLabel, New ToolStripStatusLabel, c, SeriesChartType.StackedBar, Nothing, enmType, UpdateTime, rtb, Utility.Parameters.Filter.GetShift)
    End Function

    <Fact>
    Public Sub SevenDaySessionChart()
        Open(ChartParameters.EChartType.Machine7Day, Filter("K:1", "K:1"))
        Dim c As Chart = NewChart()
        Dim rtb As New RichTextBox
        ByDays(ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine, c, rtb)
        For i As Integer = 0 To 6
            Console.WriteLine(Bar(c, i))
        Next
        Console.WriteLine(Legend(c))
        Console.WriteLine(rtb.Text)
        Assert.True(False)
    End Sub

End Class
