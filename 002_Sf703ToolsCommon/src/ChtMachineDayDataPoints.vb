' Builds the per-bar point lists of a machine chart and the set that holds them.
' ChtMachineDayDataPointsSet.Create copies the time range, shift, categories and style from an
' existing Cht7DayDataPointsSet. CreateAndAdd then wraps that source set in one
' ChtMachineDayDataPoints per bar, numbering the bars by position. Each bar reads its points from
' the wrapped Cht7DayDataPoints when it has one, and builds its two-line label lazily on the first
' BarIdentifier read, either for a data item or for the machine. OnListChanged, which AddEmpty
' calls, clears the cached label so the next read rebuilds it and refreshes the visibility and
' point-kind flags.
Imports System
Imports System.Collections.ObjectModel
Imports System.Text

Public Class ChtMachineDayDataPoints
    Inherits ChtByDaysDataPoints

    Private _dataItem As MEvDataItem = Nothing
    Private _dataPointsSet As Cht7DayDataPointsSet = Nothing
    Private _dataPoints As Cht7DayDataPoints = Nothing
    Private _machineTool As MachineTool = Nothing
    ''' <summary>
    ''' Set once a label has been built and cleared by OnListChanged. The three flags below are
    ''' written only while a label is built, so they read False until BarIdentifier is first read
    ''' and keep their last values after a list change until it is read again.
    ''' </summary>
    Private _IsInitializedBarIdentifier As Boolean = False
    Private _blnIsBarVisible As Boolean = False
    Private _blnHasExceptionPoints As Boolean = False
    Private _blnHasNormalPoints As Boolean = False
    Private _barIdentifierTypeId As ChtMachineDayDataPoints.EBarIdentifierTypeId

    ''' <summary>
    ''' Private so that instances come only through Create, which checks its inputs first.
    ''' </summary>
    Private Sub New(ByVal enmDataClass As ChtByDaysDataPoint.EDataClass, ByVal intOffset As Integer, ByVal dtmBegin As DateTime, ByVal dtmEnd As DateTime, ByVal oShift As MEvShift, ByVal oMachineTool As MachineTool, ByVal o7DDPS As Cht7DayDataPointsSet, ByVal o7DDP As Cht7DayDataPoints, ByVal oDataItem As MEvDataItem, ByVal barIdentifierTypeId As ChtMachineDayDataPoints.EBarIdentifierTypeId)
        MyBase.New(enmDataClass, intOffset, dtmBegin, dtmEnd, oShift)
        Me.MachineTool = oMachineTool
        Me.DataPointsSet = o7DDPS
        Me.DataPoints = o7DDP
        Me.DataItem = oDataItem

        Me.BarIdentifierTypeId = barIdentifierTypeId
    End Sub
    ''' <summary>
    ''' Returns Nothing when the machine tool or the set is missing, when the set has no entries, or
    ''' when its first entry is not a Cht7DayDataPoints. The data class, begin and end time and
    ''' shift come from that first entry, and intOffset is passed on unchanged as the bar's
    ''' position.
    ''' </summary>
    Public Shared Function Create(ByVal oMachineTool As MachineTool, ByVal o7DDPS As Cht7DayDataPointsSet, ByVal intOffset As Integer, ByVal oDataItem As MEvDataItem, ByVal barIdentifierTypeId As ChtMachineDayDataPoints.EBarIdentifierTypeId) As ChtMachineDayDataPoints
        If oMachineTool Is Nothing OrElse _
            o7DDPS Is Nothing OrElse _
            o7DDPS.DataPointsSet.Count = 0 Then
            Return Nothing
        End If
        Dim o7DDP As Cht7DayDataPoints = TryCast(o7DDPS.DataPointsSet.First, Cht7DayDataPoints)

        If o7DDP Is Nothing Then
            Return Nothing
        End If
        Return New ChtMachineDayDataPoints(o7DDP.DataClass, intOffset, o7DDP.BeginTime, o7DDP.EndTime, o7DDP.Shift, oMachineTool, o7DDPS, o7DDP, oDataItem, barIdentifierTypeId)
    End Function

    Public Property DataItem() As MEvDataItem
        Get
            Return _dataItem
        End Get
        Private Set(ByVal value As MEvDataItem)
            _dataItem = value
        End Set
    End Property

    Public Property DataPointsSet() As Cht7DayDataPointsSet
        Get
            Return _dataPointsSet
        End Get
        Private Set(ByVal value As Cht7DayDataPointsSet)
            _dataPointsSet = value
        End Set
    End Property
    Public Property DataPoints() As Cht7DayDataPoints
        Get
            Return _dataPoints
        End Get
        Private Set(ByVal value As Cht7DayDataPoints)
            _dataPoints = value
        End Set
    End Property

    ''' <summary>
    ''' The wrapped list's points take priority. The base class list is used only when there is no
    ''' wrapped list or the wrapped list has no Points.
    ''' </summary>
    Public Overrides ReadOnly Property Points() As ReadOnlyCollection(Of ChtByDaysDataPoint)
        Get
            If Not DataPoints Is Nothing Then
                If Not DataPoints.Points Is Nothing Then
                    Return DataPoints.Points
                End If
            End If
            Return MyBase.Points
        End Get
    End Property

    Public Property MachineTool() As MachineTool
        Get
            Return Me._machineTool
        End Get
        Private Set(ByVal value As MachineTool)
            Me._machineTool = value
        End Set
    End Property

    ''' <summary>
    ''' The type id picks the text: DataItem gives the data-item label, and every other value,
    ''' Machine included, gives the machine label. Reading this property is also what refreshes
    ''' IsBarVisible, HasExceptionPoints and HasNormalPoints.
    ''' </summary>
    Public Overrides ReadOnly Property BarIdentifier() As Object
        Get
            If Not Me.IsInitializedBarIdentifier Then
                Me.InitializeBarIdentifier()
            End If
            Select Case Me.BarIdentifierTypeId
                Case EBarIdentifierTypeId.DataItem
                    Return Me.BarIdentifierDataItem
                Case Else
                    Return Me.BarIdentifierMachineTool
            End Select
        End Get
    End Property
    Private Property IsInitializedBarIdentifier() As Boolean
        Get
            Return Me._IsInitializedBarIdentifier
        End Get
        Set(ByVal value As Boolean)
            Me._IsInitializedBarIdentifier = value
        End Set
    End Property
    Private Sub InitializeBarIdentifier()
        Select Case Me.BarIdentifierTypeId
            Case EBarIdentifierTypeId.DataItem
                Me.IsInitializedBarIdentifier = Me.InitializeBarIdentifierDataItem()
            Case Else
                Me.IsInitializedBarIdentifier = Me.InitializeBarIdentifierMachineTool()
        End Select
    End Sub
    ''' <summary>
    ''' Every point must have a Category, since its series category id is read directly. Production
    ''' time comes from the three production series categories. Each such point is counted as normal
    ''' or exception by Category.IsException rather than by its id, so a ProductionException point
    ''' without IsException counts as normal. The total takes every point except InCycle and Normal
    ''' ones, so production time is part of its own denominator.
    ''' </summary>
    Private Function InitializeBarIdentifierDataItem() As Boolean
        Dim tsProduction As TimeSpan = TimeSpan.Zero
        Dim tsTotal As TimeSpan = TimeSpan.Zero
        Dim foundProduction As Boolean = False
        Dim foundNormalProduction As Boolean = False
        Dim foundExceptionalProduction As Boolean = False
        For Each dp As ChtByDaysDataPoint In Me.Points
            Select Case dp.Category.SessionSeriesCategoryId
                Case MEvDataPoints.ESeriesCategory.ProductionNormal, _
                MEvDataPoints.ESeriesCategory.ProductionFootNoteA, MEvDataPoints.ESeriesCategory.ProductionException
                    If dp.Category.IsException Then
                        ' Exception.
                        foundExceptionalProduction = True
                    Else
                        'Normal
                        foundNormalProduction = True
                    End If
                    tsProduction = tsProduction.Add(dp.ActualDuration)
                    foundProduction = True
            End Select
            Select Case dp.Category.SessionSeriesCategoryId
                Case MEvDataPoints.ESeriesCategory.InCycle, _
                MEvDataPoints.ESeriesCategory.Normal
                Case Else
                    tsTotal = tsTotal.Add(dp.ActualDuration)
            End Select
        Next
        ' Rounds to the nearest whole second: the sub-second part is dropped, then one second is
        ' added at 500 ms or more, so 1:59:59.5 becomes 2:00:00. The percentage still uses the
        ' unrounded time.
        Dim tsRoundedProduction As New TimeSpan(tsProduction.Days, tsProduction.Hours, tsProduction.Minutes, tsProduction.Seconds)
        If tsProduction.Milliseconds >= 500 Then
            tsRoundedProduction = tsRoundedProduction.Add(TimeSpan.FromSeconds(1))
        End If
        ' The bar is shown only if at least one production point was found, so a data item with no
        ' production time stays hidden.
        Me.MyIsBarVisible = foundProduction
        Me.MyHasExceptionPoints = foundExceptionalProduction
        Me.MyHasNormalPoints = foundNormalProduction

        Dim sb As New StringBuilder
        ' A DataItem must have been given whenever the type id is DataItem, since its name forms
        ' the first line of the label.
        sb.AppendLine(Me.DataItem.ItemName)
        ' "0.0##%" multiplies by 100 and keeps one to three decimals. Example: 2 h of production
        ' out of 8 h total shows "02:00:00 (25.0%)". A bar with no total time shows 0.0%.
        sb.AppendFormat("{0} ({1})", tsRoundedProduction.ToString, If(tsTotal > TimeSpan.Zero, tsProduction.TotalSeconds / tsTotal.TotalSeconds, 0).ToString("0.0##%"))
        Me.BarIdentifierDataItem = sb.ToString
        Return True
    End Function

    Public Property MyIsBarVisible() As Boolean
        Get
            Return Me._blnIsBarVisible
        End Get
        Private Set(ByVal value As Boolean)
            Me._blnIsBarVisible = value
        End Set
    End Property
    Public Property MyHasExceptionPoints() As Boolean
        Get
            Return Me._blnHasExceptionPoints
        End Get
        Private Set(ByVal value As Boolean)
            Me._blnHasExceptionPoints = value
        End Set
    End Property
    Public Property MyHasNormalPoints() As Boolean
        Get
            Return Me._blnHasNormalPoints
        End Get
        Private Set(ByVal value As Boolean)
            Me._blnHasNormalPoints = value
        End Set
    End Property

    ''' <summary>
    ''' Builds summary times over this bar's begin time, end time and shift, and formats them for
    ''' this machine with this bar as the only list. A Nothing shift becomes a no-shift inside
    ''' ChtMachineDaySummaryTimes.Create.
    ''' </summary>
    Public Function GetSummaryText() As ChtMachineDaySummaryText
        Dim dTimes As ChtMachineDaySummaryTimes = ChtMachineDaySummaryTimes.Create(Me.BeginTime, Me.EndTime, Me.Shift)
        Return dTimes.GetSummaryText(Me.MachineTool, Me)
    End Function

    ''' <summary>
    ''' Production here is any point whose overall summary type is Production, whatever its series
    ''' category. dp0 ends up as the last point in the list. All three flags are set True, so once
    ''' its label is built a machine bar reports itself visible with both point kinds, whatever its
    ''' contents.
    ''' </summary>
    Private Function InitializeBarIdentifierMachineTool() As Boolean
        Dim tsProduction As TimeSpan = TimeSpan.Zero
        Dim tsTotal As TimeSpan = TimeSpan.Zero
        Dim dp0 As ChtByDaysDataPoint = Nothing
        For Each dp As ChtByDaysDataPoint In Me.Points
            dp0 = dp
            Dim typeId As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType = dp.GetOverallSummaryElapsedTimeType()
            If typeId = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.Production Then
                tsProduction = tsProduction.Add(dp.ActualDuration)
            End If
            ' As in the data-item label, InCycle and Normal points are left out of the denominator.
            Select Case dp.Category.SessionSeriesCategoryId
                Case MEvDataPoints.ESeriesCategory.InCycle, _
                MEvDataPoints.ESeriesCategory.Normal
                Case Else
                    tsTotal = tsTotal.Add(dp.ActualDuration)
            End Select
        Next
        ' Same whole-second rounding as in the data-item label.
        Dim tsRoundedProduction As New TimeSpan(tsProduction.Days, tsProduction.Hours, tsProduction.Minutes, tsProduction.Seconds)
        If tsProduction.Milliseconds >= 500 Then
            tsRoundedProduction = tsRoundedProduction.Add(TimeSpan.FromSeconds(1))
        End If
        Dim sb As New StringBuilder
        Dim machineString As String = Me.MachineTool.Name
        ' When the effective end date is today or later and the list is not empty, the machine
        ' name is followed by the summary type name of the last point, such as the name plus
        ' "(Production)". Otherwise the name stands alone.
        If Utility.Parameters.EffectiveEndDate >= Date.Today AndAlso Not dp0 Is Nothing Then
            machineString = String.Format("{0} ({1})", Me.MachineTool.Name, ChtMachineDaySummaryTimes.GetSummaryElapsedTimeTypeName(dp0.GetOverallSummaryElapsedTimeType))
        End If
        sb.AppendLine(machineString)
        sb.AppendFormat("{0} ({1})", tsRoundedProduction.ToString, If(tsTotal > TimeSpan.Zero, tsProduction.TotalSeconds / tsTotal.TotalSeconds, 0).ToString("0.0##%"))
        Me.BarIdentifierMachineTool = sb.ToString
        Me.MyIsBarVisible = True
        Me.MyHasExceptionPoints = True
        Me.MyHasNormalPoints = True
        Return True
    End Function
    Public Enum EBarIdentifierTypeId
        Machine
        DataItem
    End Enum
    Public Property BarIdentifierTypeId() As EBarIdentifierTypeId
        Get
            Return Me._barIdentifierTypeId
        End Get
        Private Set(ByVal value As EBarIdentifierTypeId)
            Me._barIdentifierTypeId = value
        End Set
    End Property
    ''' <summary>
    ''' Cached label texts, empty until their builder has run.
    ''' </summary>
    Private Property BarIdentifierDataItem() As String = ""
    Private Property BarIdentifierMachineTool() As String = ""
    ''' <summary>
    ''' Returns Nothing when no empty point is available for this data class. With a wrapped list,
    ''' the point goes into that list and OnListChanged is called here so the label is rebuilt on
    ''' the next read. Otherwise the point goes into the base list through Append.
    ''' </summary>
    Public Function AddEmpty() As ChtByDaysDataPoint
        Dim dp As ChtByDaysDataPoint = ChtByDaysDataPoint.Empty(Me.DataClass)
        If Not dp Is Nothing Then
            If Not Me.DataPoints Is Nothing Then
                Me.DataPoints.Append(dp)
                Me.OnListChanged()
            Else
                Me.Append(dp)
            End If
            Return dp
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Only marks the label as stale; the label text and the three flags are rebuilt on the next
    ''' BarIdentifier read.
    ''' </summary>
    Protected Overrides Sub OnListChanged()
        Me.IsInitializedBarIdentifier = False
    End Sub


    ''' <summary>
    ''' These three overrides return stored flags without building the label, so read BarIdentifier
    ''' first to get values that match the current points.
    ''' </summary>
    Public Overrides ReadOnly Property HasExceptionPoints() As Boolean
        Get
            Return MyHasExceptionPoints
        End Get
    End Property
    Public Overrides ReadOnly Property HasNormalPoints() As Boolean
        Get
            Return MyHasNormalPoints
        End Get
    End Property
    Public Overrides ReadOnly Property IsBarVisible() As Boolean
        Get
            Return MyIsBarVisible
        End Get
    End Property
End Class

''' <summary>
''' Gets its time range and shift once, from its source set, when it is created. Every bar later
''' added through CreateAndAdd is built from a source set passed in with that call.
''' </summary>
Public Class ChtMachineDayDataPointsSet
    Inherits ChtByDaysDataPointsSet

    ''' <summary>
    ''' Stays MachineEvent until the constructor stores the data class of the source set.
    ''' </summary>
    Private _DataClass As ChtByDaysDataPoint.EDataClass = ChtByDaysDataPoint.EDataClass.MachineEvent

    Private Sub New(ByVal enmDataClass As ChtByDaysDataPoint.EDataClass, ByVal beginTime As DateTime, ByVal endTime As DateTime, ByVal shift As MEvShift, ByVal oCategories As Cht7DayDataCategories, ByVal styleId As MEvDataPoints.StyleId)
        ' Expects to be given work times for 7 days; even if data is less.
        MyBase.New(oCategories, styleId, beginTime, endTime, shift)
        Me.DataClass = enmDataClass
    End Sub
    ''' <summary>
    ''' Returns Nothing for a missing or empty set. Times and shift come from the first entry, which
    ''' here may be any ChtByDaysDataPoints. The data class, categories and style come from the set
    ''' itself.
    ''' </summary>
    Public Shared Function Create(ByVal o7DDPS As Cht7DayDataPointsSet) As ChtMachineDayDataPointsSet
        If Not o7DDPS Is Nothing Then
            Dim o7DDP As ChtByDaysDataPoints = o7DDPS.DataPointsSet.FirstOrDefault
            If Not o7DDP Is Nothing Then
                Return New ChtMachineDayDataPointsSet(o7DDPS.DataClass, o7DDP.BeginTime, o7DDP.EndTime, o7DDP.Shift, o7DDPS.Categories, o7DDPS.Style)
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' The new bar's offset is the current count, so bars get 0, 1, 2 in the order they are added.
    ''' When ChtMachineDayDataPoints.Create returns Nothing, nothing is added and the next bar gets
    ''' the same offset.
    ''' </summary>
    Public Sub CreateAndAdd(ByVal oMachineTool As MachineTool, ByVal o7DDPS As Cht7DayDataPointsSet, ByVal oDataItem As MEvDataItem, ByVal barIdentifierTypeId As ChtMachineDayDataPoints.EBarIdentifierTypeId)
        Dim dp As ChtMachineDayDataPoints = ChtMachineDayDataPoints.Create(oMachineTool, o7DDPS, Me.DataPointsSet.Count, oDataItem, barIdentifierTypeId)
        If Not dp Is Nothing Then
            Me.DataPointsSet.Add(dp)
        End If
    End Sub
    Public Property DataClass() As ChtByDaysDataPoint.EDataClass
        Get
            Return Me._DataClass
        End Get
        Private Set(ByVal value As ChtByDaysDataPoint.EDataClass)
            Me._DataClass = value
        End Set
    End Property

End Class
