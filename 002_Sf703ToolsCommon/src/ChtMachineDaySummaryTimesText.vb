Imports System
Imports System.Collections.ObjectModel

Partial Public Class ChtMachineDaySummaryTimes

    ''' <summary>
    ''' Totals the points of the bars by summary type, a consolidated session split into its parts,
    ''' and writes the machine, the span, the shift and one line per type with time. With a shift,
    ''' the time in and out of it over the span is given as well. Example line: "Production:
    ''' 02:00:00 (25%)", the share being of all typed time.
    ''' </summary>
    Public Function GetSummaryText(ByVal machineTool As MachineTool, ByVal bars As ReadOnlyCollection(Of ChtByDaysDataPoints)) As ChtMachineDaySummaryText
        Dim t As New ChtMachineDaySummaryText
        Dim tsTotal As TimeSpan = TimeSpan.Zero
        Dim segments As ChtMachineDataSummaryTimeSegments

        For Each bar As ChtByDaysDataPoints In bars
            If bar Is Nothing Then Continue For
            For Each dp As ChtByDaysDataPoint In bar.Points
                segments = dp.GetSummaryElapsedTimeSegments()
                If segments Is Nothing Then Continue For
                For Each s As ChtMachineDataSummaryTimeSegment In segments.Items
                    Me.SummaryElapsedTime(s.TypeId) = Me.SummaryElapsedTime(s.TypeId).Add(s.ElapsedTime)
                    tsTotal = tsTotal.Add(s.ElapsedTime)
                Next s
            Next dp
        Next bar
        If Me.Shift.Enabled Then
            Me.SummaryElapsedTime(ESummaryElapsedTimeType.InShift) = Me.Shift.InShiftTime(Me.BeginTime, Me.EndTime)
            Me.SummaryElapsedTime(ESummaryElapsedTimeType.OutOfShift) = Me.EndTime.Subtract(Me.BeginTime).Subtract(Me.SummaryElapsedTime(ESummaryElapsedTimeType.InShift))
        End If

        If machineTool IsNot Nothing Then t.SB.AppendLine(machineTool.Name)
        t.SB.AppendLine(String.Format("From {0} to {1}", Me.BeginTime, Me.EndTime))
        If Me.Shift.Enabled Then t.SB.AppendLine(Me.Shift.ToTitleText)
        For Each enmType As ESummaryElapsedTimeType In [Enum].GetValues(GetType(ESummaryElapsedTimeType)).Cast(Of ESummaryElapsedTimeType).Distinct
            If TimeSpan.Zero < Me.SummaryElapsedTime(enmType) Then
                t.SB.AppendLine(Me.MakeSummaryLine(enmType, Me.SummaryElapsedTime(enmType), tsTotal))
            End If
        Next enmType
        Return t
    End Function

End Class
