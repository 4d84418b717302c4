Imports System.Windows.Forms.DataVisualization.Charting
Imports Sf703ToolsCommon

''' <summary>
''' The chart window of ZenvoRioChart: the chart, the summary and details text beside it and a
''' status strip. It is titled and filled from the parameters of the command file.
''' </summary>
Public Class ChartWindow
    Inherits Form
    Implements IDetailsTextPane

#Region "Member Declarations"
    Private m_Chart As New Chart
    Private m_rtbSummary As New RichTextBox
    Private m_lblDetails As New Label
    Private m_rtbDetails As New RichTextBox
    Private m_itemStatus As New ToolStripStatusLabel
    Private m_itemIssue As New ToolStripStatusLabel
#End Region

#Region "Start"
    ''' <summary>
    ''' ZenvoRioChart.exe commandfile.xml: a missing or invalid command file ends the program (Parse
    ''' has shown why).
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main(ByVal args() As String)
        ' When no argument is given, an empty path goes to Parse. Open then returns Nothing and
        ' Main ends without showing a window, so visual styles are never enabled for a run that
        ' fails.
        Dim w As ChartWindow = Open(If(args.Length > 0, args(0), ""))
        If Not w Is Nothing Then
            Application.EnableVisualStyles()
            Application.Run(w)
        End If
    End Sub

    ''' <summary>
    ''' Reads the command file and hands its parameters to the library; Nothing when Parse returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function Open(ByVal strCommandFile As String) As ChartWindow
        Dim p As ChartParameters = ChartParameters.Parse(strCommandFile)
        If p Is Nothing Then
            Return Nothing
        End If
        ' The shared parameters must be set before the window exists. BuildChart reads
        ' Utility.Parameters rather than p, and Cht7DayDataCategory.Times reads its filter's shift
        ' when it computes displayed durations.
        Utility.Parameters = p
        Return New ChartWindow(p)
    End Function

    Private Sub New(ByVal p As ChartParameters)
        Dim pnlText As New Panel
        Dim stsMain As New StatusStrip

        Text = p.WindowTitle
        Size = New Size(1100, 700)
        m_Chart.ChartAreas.Add("ChartArea1")
        m_Chart.Dock = DockStyle.Fill
        pnlText.Dock = DockStyle.Right
        pnlText.Width = 350
        m_rtbSummary.Dock = DockStyle.Top
        m_rtbSummary.Height = 300
        m_lblDetails.Dock = DockStyle.Top
        m_lblDetails.Text = "Details"
        m_rtbDetails.Dock = DockStyle.Fill
        ' WinForms docks controls from the last in the collection to the first. So the summary box
        ' takes the top 300 pixels, the label sits under it, and the details box, listed first,
        ' fills what is left.
        pnlText.Controls.AddRange(New Control() {m_rtbDetails, m_lblDetails, m_rtbSummary})
        stsMain.Items.AddRange(New ToolStripItem() {m_itemStatus, m_itemIssue})
        ' The same reverse order docks the status strip first and the 350-pixel text panel at the
        ' right. The chart is listed first so that it fills the remaining area.
        Controls.AddRange(New Control() {m_Chart, pnlText, stsMain})
    End Sub
#End Region

#Region "Chart"
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Building here runs the chart job once, after the form's handle exists and before it is
        ' first shown.
        BuildChart()
    End Sub

    ''' <summary>
    ''' Runs the chart job that the command file's ChartType names, with its preferred series type,
    ''' up to now.
    ''' </summary>
    Public Function BuildChart() As DataPoint
        Dim p As ChartParameters = Utility.Parameters
        Dim enmTypeId As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId

        ' The utilization and file-transfer cases return straight from their job. Only the two
        ' one-day choices and every other chart type reach the by-days run below, and those other
        ' types get the seven-day one-machine set.
        Select Case p.ChartType
            Case ChartParameters.EChartType.MachineUtilization
                ' Only this job receives the window itself, as the IDetailsTextPane whose label
                ' and details box it can fill. The file-transfer jobs get neither that pane nor
                ' the summary box.
                Return Utility.MyData.MachineEventHandler.DataRecords.BuildUtilizationChartRun(m_itemStatus, m_itemIssue, m_Chart, Me, p.PreferredSeriesChartType, Nothing, MEvDataRecords.BuildSummaryChartType.PrimaryOnly, Now)

            Case ChartParameters.EChartType.DncFileDownload
                Return New DncFileHistoryRecords().Build7DayChartFileTransfer(DncFileHistoryRecords.EFileTransferReportTypes.Download, m_itemStatus, m_itemIssue, m_Chart, p.PreferredSeriesChartType, Nothing, Now)

            Case ChartParameters.EChartType.DncFileUpload
                Return New DncFileHistoryRecords().Build7DayChartFileTransfer(DncFileHistoryRecords.EFileTransferReportTypes.Upload, m_itemStatus, m_itemIssue, m_Chart, p.PreferredSeriesChartType, Nothing, Now)

            Case ChartParameters.EChartType.DncFileTransfer
                Return New DncFileHistoryRecords().Build7DayChartFileTransfer(DncFileHistoryRecords.EFileTransferReportTypes.AllTransfers, m_itemStatus, m_itemIssue, m_Chart, p.PreferredSeriesChartType, Nothing, Now)

            Case ChartParameters.EChartType.Machine1DaySummary
                enmTypeId = ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DaySummaryNMachines

            Case ChartParameters.EChartType.Machine1DayDetails
                enmTypeId = ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine

            Case Else
                enmTypeId = ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine
        End Select

        ' The shift is computed from the filter at call time, and Now makes the current moment the
        ' end of the run. The summary box is passed so the run can write its summary text there.
        Return Utility.MyData.MachineEventHandler.DataRecords.BuildByDaysChartRun(m_itemStatus, m_itemIssue, m_Chart, p.PreferredSeriesChartType, Nothing, enmTypeId, Now, m_rtbSummary, p.Filter.GetShift)
    End Function
#End Region

#Region "Properties"
    Public ReadOnly Property MyChart As Chart
        Get
            Return m_Chart
        End Get
    End Property

    ''' <summary>
    ''' This property and MyRTB are how the library reaches the details label and text box through
    ''' IDetailsTextPane.
    ''' </summary>
    Public ReadOnly Property MyLabel As Label Implements IDetailsTextPane.MyLabel
        Get
            Return m_lblDetails
        End Get
    End Property

    Public ReadOnly Property MyRTB As RichTextBox Implements IDetailsTextPane.MyRTB
        Get
            Return m_rtbDetails
        End Get
    End Property
#End Region

End Class
