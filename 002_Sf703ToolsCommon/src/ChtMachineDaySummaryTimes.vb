' Collects elapsed times per summary type for one time range and shift and turns them into display
' lines. Create fills in a no-shift shift when none is given. The default indexer stores and reads
' one TimeSpan per defined type, and MakeSummaryLine rounds a time to whole seconds and, for most
' types, adds its share of a total. GetSummaryElapsedTimeTypeName supplies the labels used both in
' these lines and in the machine bar label. Text for a single list of points is produced by the
' collection overload of GetSummaryText.
Imports System
Imports System.Collections.Generic

Partial Public Class ChtMachineDaySummaryTimes

    Private Sub New()

    End Sub

    Protected Sub New(ByVal beginTime As DateTime, ByVal endTime As DateTime, ByVal shift As MEvShift)
        Me.BeginTime = beginTime
        Me.EndTime = endTime
        Me.Shift = shift
    End Sub
    ''' <summary>
    ''' A Nothing shift is replaced by MEvShift.CreateNoShift, so Shift is never Nothing on an
    ''' instance made by Create.
    ''' </summary>
    Public Shared Function Create(ByVal beginTime As DateTime, ByVal endTime As DateTime, ByVal shift As MEvShift) As ChtMachineDaySummaryTimes
        If shift Is Nothing Then
            'Use no shift.
            shift = MEvShift.CreateNoShift
        End If
        Return New ChtMachineDaySummaryTimes(beginTime, endTime, shift)
    End Function

    Private _BeginTime As DateTime = Date.MinValue
    Public Property BeginTime() As DateTime
        Get
            Return Me._BeginTime
        End Get
        Private Set(ByVal value As DateTime)
            Me._BeginTime = value
        End Set
    End Property
    Private _EndTime As DateTime = Date.MinValue
    Public Property EndTime() As DateTime
        Get
            Return Me._EndTime
        End Get
        Private Set(ByVal value As DateTime)
            Me._EndTime = value
        End Set
    End Property

    Private _Shift As MEvShift = MEvShift.CreateNoShift
    Public Property Shift() As MEvShift
        Get
            Return Me._Shift
        End Get
        Private Set(ByVal value As MEvShift)
            Me._Shift = value
        End Set
    End Property


    ''' <summary>
    ''' Wraps the one list in a one-element read-only collection and hands it to the collection
    ''' overload, so both entry points share a single formatting routine.
    ''' </summary>
    Public Function GetSummaryText(ByVal machineTool As MachineTool, ByVal points As ChtByDaysDataPoints) As ChtMachineDaySummaryText

        Dim l As New List(Of ChtByDaysDataPoints)
        l.Add(points)
        Return Me.GetSummaryText(machineTool, l.AsReadOnly)
    End Function

    ''' <summary>
    ''' MakeSummaryLine shows InShift, OutOfShift and NotScheduledForWork as a time only; every
    ''' other member also gets a percentage.
    ''' </summary>
    Public Enum ESummaryElapsedTimeType
        Production
        PlannedBreak
        UnplannedBreak
        Information
        IdleOrNoData
        InShift
        OutOfShift
        NotScheduledForWork
        ' A break of no known reason is idle time: GetSummaryElapsedTimeType starts from it, so that
        ' each role, Production too, moves the result from there.
        UnknownBreak = IdleOrNoData
    End Enum

    Private _SummaryElapsedTime As New Dictionary(Of ChtMachineDaySummaryTimes.ESummaryElapsedTimeType, TimeSpan)
    ''' <summary>
    ''' Reading an undefined or never-set type gives TimeSpan.Zero. Setting a value replaces any
    ''' earlier one, while a value for an undefined type is dropped and so reads back as zero.
    ''' UnknownBreak and IdleOrNoData share one slot because they have the same value.
    ''' </summary>
    Default Public Property SummaryElapsedTime(ByVal t As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType) As TimeSpan
        Get
            If [Enum].IsDefined(GetType(ESummaryElapsedTimeType), t) Then
                Dim ts As TimeSpan = TimeSpan.Zero
                If Me._SummaryElapsedTime.TryGetValue(t, ts) Then
                    Return ts
                End If
            End If
            Return TimeSpan.Zero
        End Get
        Set(ByVal value As TimeSpan)
            If Me._SummaryElapsedTime.ContainsKey(t) Then
                Me._SummaryElapsedTime.Remove(t)
            End If
            If [Enum].IsDefined(GetType(ESummaryElapsedTimeType), t) Then
                Me._SummaryElapsedTime.Add(t, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rounds to the nearest second, so 3:04:05.7 becomes 3:04:06. For all but the three
    ''' shift-related types, the line also shows e as a share of totalTime with up to three
    ''' decimals: 2 h of 8 h gives "25%". That share is only meaningful when totalTime is above
    ''' zero.
    ''' </summary>
    Private Function MakeSummaryLine(ByVal t As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType, ByVal e As TimeSpan, ByVal totalTime As TimeSpan) As String

        Dim tsRounded As New TimeSpan(e.Days, e.Hours, e.Minutes, e.Seconds)
        If e.Milliseconds >= 500 Then
            tsRounded = tsRounded.Add(TimeSpan.FromSeconds(1))
        End If
        Select Case t
            Case ESummaryElapsedTimeType.NotScheduledForWork, ESummaryElapsedTimeType.InShift, ESummaryElapsedTimeType.OutOfShift
                Return String.Format("{0}: {1}", ChtMachineDaySummaryTimes.GetSummaryElapsedTimeTypeName(t), tsRounded.ToString)
            Case Else
                Return String.Format("{0}: {1} ({2})", ChtMachineDaySummaryTimes.GetSummaryElapsedTimeTypeName(t), tsRounded.ToString, (e.TotalSeconds / totalTime.TotalSeconds).ToString("0.###%"))
        End Select

    End Function
    ''' <summary>
    ''' Defined types get a fixed display name, except Production and Information, which fall
    ''' through to their enum names. An undefined value, such as 42 cast to the enum, gives
    ''' "Undefined type 42". UnknownBreak prints as "Idle/No Data" because it equals IdleOrNoData.
    ''' </summary>
    Public Shared Function GetSummaryElapsedTimeTypeName(ByVal t As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType) As String
        If [Enum].IsDefined(GetType(ESummaryElapsedTimeType), t) Then
            Select Case t
                Case ESummaryElapsedTimeType.IdleOrNoData
                    Return "Idle/No Data"
                Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.PlannedBreak
                    Return "Planned Break"
                Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnplannedBreak
                    Return "Unplanned Break"
                Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.InShift
                    Return "Time in Shift"
                Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.OutOfShift
                    Return "Time out of Shift"
                Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork
                    Return "Not scheduled for work"
                Case Else
                    Return t.ToString
            End Select
        Else
            Return "Undefined type " & t.ToString
        End If
    End Function

End Class
