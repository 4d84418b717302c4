' Turns machine-event state records into per-day chart segments for a seven-day state chart.
' MEvShift holds the shift window, MEvStateDataPoint wraps one record and works out when its state
' began and ended, and MEvStateDataPoints collects those points for one data item. Create must run
' first: it fixes the date window, builds one category per state value plus a fallback Missing
' category, and publishes the effective dates to Utility.Parameters. Callers then Add points, and
' Make7DayDataPointsSet walks them front to back, slicing each state at day boundaries and filling
' gaps with the standard missing category.
Partial Public Class MEvShift
  Private _Enabled As Boolean
  Private _BeginTime As TimeSpan
  Private _EndTime As TimeSpan
  Private _SpansMidnight As Boolean

  Public Shared Function CreateNoShift() As MEvShift
    Return New MEvShift
  End Function
  Public Shared Function Create(ByVal blnEnabled As Boolean, ByVal tsBeginTime As TimeSpan, ByVal tsEndTime As TimeSpan, ByVal blnSpansMidnight As Boolean) As MEvShift
    Return New MEvShift(blnEnabled, tsBeginTime, tsEndTime, blnSpansMidnight)
  End Function

  Public Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Private Set(value As Boolean)
      _Enabled = value
    End Set
  End Property

  Public Property BeginTime As TimeSpan
    Get
      Return _BeginTime
    End Get
    Private Set(value As TimeSpan)
      _BeginTime = value
    End Set
  End Property
  Public Property EndTime As TimeSpan
    Get
      Return _EndTime
    End Get
    Private Set(value As TimeSpan)
      _EndTime = value
    End Set
  End Property
  Public Property SpansMidnight As Boolean
    Get
      Return _SpansMidnight
    End Get
    Private Set(value As Boolean)
      _SpansMidnight = value
    End Set
  End Property

  ''' <summary>
  ''' With SpansMidnight set, BeginTime and EndTime bound the off-shift gap, so the title reads from
  ''' EndTime over midnight to BeginTime: BeginTime 06:00 and EndTime 22:00 give "Shift: 22:00:00 to
  ''' 06:00:00". A disabled shift gives an empty title.
  ''' </summary>
  Public Function ToTitleText() As String
    If Enabled Then
      If SpansMidnight Then
        Return String.Format("Shift: {0} to {1}", EndTime.ToString, BeginTime.ToString)
      Else
        Return String.Format("Shift: {0} to {1}", BeginTime.ToString, EndTime.ToString)
      End If
    Else
      Return ""
    End If
  End Function
  ''' <summary>
  ''' Uses the same reading of the two times: with SpansMidnight, BeginTime 06:00 and EndTime 22:00
  ''' give one day minus 16 hours, which is 8 hours. Without it the result is EndTime minus
  ''' BeginTime. A disabled shift counts as the whole 24-hour day.
  ''' </summary>
  Public Function TotalShiftTime() As TimeSpan
    If Enabled Then
      If SpansMidnight Then
        Return TimeSpan.FromDays(1).Subtract(EndTime.Subtract(BeginTime))
      Else
        Return EndTime.Subtract(BeginTime)
      End If
    Else
      Return TimeSpan.FromDays(1)
    End If
  End Function
End Class

''' <summary>
''' One state record as a chart point; this class works out the state's timing and answers every
''' transfer and consolidation question with none.
''' </summary>
Public Class MEvStateDataPoint
  Inherits MEvDataPoint

  Private Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift)
    MyBase.New(r, oShift)
  End Sub
  Protected Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
    MyBase.New(r, oShift, c)
  End Sub
  ''' <summary>
  ''' Only a StateEndElapsedTime record that carries an elapsed time starts before its timestamp:
  ''' stamped 10:30 with an elapsed start of 10:00, it begins at 10:00. Every other record starts
  ''' and ends at its timestamp, which gives a zero-length state.
  ''' </summary>
  Public ReadOnly Property StateStart As DateTime
    Get
      With MyBase.EvDataRecord
        Select Case .Value.RoleId
          Case MEvConstants.EMEvValueRoleId.StateEndElapsedTime
            If .ElapsedTime.Exists Then
              Return .ElapsedTime.StartTime
            Else
              Return .DateTimeStamp
            End If
          Case Else
            Return .DateTimeStamp
        End Select
      End With
    End Get
  End Property
  ''' <summary>
  ''' True only when the record has a timestamp and the state has positive length, so the 10:00 to
  ''' 10:30 example counts but a plain timestamped record does not.
  ''' </summary>
  Public ReadOnly Property HasStateEnd As Boolean
    Get
      Return MyBase.EvDataRecord.DateTimeStampExists AndAlso StateStart < StateEnd
    End Get
  End Property
  Public ReadOnly Property StateEnd As DateTime
    Get
      Return MyBase.EvDataRecord.DateTimeStamp
    End Get
  End Property
  Public Shared Function CreateUncategorized(ByVal r As MEvDataRecord, ByVal oShift As MEvShift) As MEvStateDataPoint
    If r Is Nothing Then
      Return Nothing
    Else
      Return New MEvStateDataPoint(r, oShift)
    End If
  End Function
  ''' <summary>
  ''' Returns Nothing if either the record or the category is missing, so callers must check the
  ''' result.
  ''' </summary>
  Public Overloads Shared Function CreateCategorized(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory) As MEvStateDataPoint
    If r Is Nothing Then
      Return Nothing
    ElseIf c Is Nothing Then
      Return Nothing
    Else
      Return New MEvStateDataPoint(r, oShift, c)
    End If
  End Function
  ''' <summary>
  ''' Lets the base class categorize this point by rebuilding it from the same record and shift with
  ''' the chosen category.
  ''' </summary>
  Protected Overrides Function CreateCategorized(ByVal c As Cht7DayDataCategory) As ChtDataPoint
    Return CreateCategorized(Me.EvDataRecord, Me.Shift, c)
  End Function
  ''' <summary>
  ''' Compares the record's ValueId with each category Number in turn and returns the first match,
  ''' or Nothing when no category has that number. Create passes each state value's Number to
  ''' AddCategoryState, and this match is what ties records to those values.
  ''' </summary>
  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories) As Cht7DayDataCategory
    Dim intValueId As Integer = MyBase.EvDataRecord.Value.ValueId

    For Each c As Cht7DayDataCategory In categories
      If c.Number = intValueId Then Return c
    Next c
    Return Nothing
  End Function
  ''' <summary>
  ''' The reference point plays no part for state records.
  ''' </summary>
  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories, ByVal dpReference As ChtDataPoint) As Cht7DayDataCategory
    Return GetCategory(categories)
  End Function
  Public Overrides ReadOnly Property TransferFailed As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property TransferSucceeded As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Any status other than Normal counts as an exception.
  ''' </summary>
  Public Overrides ReadOnly Property IsException As Boolean
    Get
      Select Case MyBase.EvDataRecord.Value.StatusId
        Case MEvConstants.EMEvValueStatusId.Normal
          Return False
        Case Else
          Return True
      End Select
    End Get
  End Property
  Public Overrides ReadOnly Property IsConsolidated As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' State points never merge, which matches IsConsolidated being False and ConsolidatedPoints
  ''' being empty.
  ''' </summary>
  Public Overrides Function TryConsolidate(ByVal dp As ChtDataPoint) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Builds a new empty list on each read.
  ''' </summary>
  Public Overrides ReadOnly Property ConsolidatedPoints As ObjectModel.ReadOnlyCollection(Of ChtDataPoint)
    Get
      Return New List(Of ChtDataPoint)().AsReadOnly
    End Get
  End Property

  Public Overrides Function MakeFormatContext() As ChtDataRecord.FormatContext
    Return ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.Singleton)
  End Function
End Class

Public Class MEvStateDataPoints
  Inherits MEvDataPoints

  ''' <summary>
  ''' Points in the order they were added; Make7DayDataPointsSet consumes them in this order.
  ''' </summary>
  Private _Items As List(Of MEvStateDataPoint)

  ''' <summary>
  ''' A read-only view of the live list, so later Add and Remove calls show through it.
  ''' </summary>
  Public ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of MEvStateDataPoint)
    Get
      Return _Items.AsReadOnly
    End Get
  End Property

  Private Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal shift As MEvShift, ByVal styleId As MEvDataPoints.StyleId)
    MyBase.New(startDate, endDate, shift, styleId)
    _Items = New List(Of MEvStateDataPoint)
  End Sub
  ''' <summary>
  ''' Returns Nothing when the data item is missing or is not of the State value type. The effective
  ''' dates in Utility.Parameters are updated only when a set is returned.
  ''' </summary>
  Public Shared Function Create(ByVal edi As MEvDataItem, ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As DateTime) As MEvStateDataPoints
    Dim dtmBeginTime As DateTime
    Dim dtmEndTime As DateTime
    Dim m As MEvStateDataPoints
    Dim dtmStartDate As DateTime

    If Not edi Is Nothing Then Diagnostics.Debug.Print(TypeName(edi.Properties.ValueList))

    If Utility.Parameters.Filter.EnabledTimeSpanStartDate Then
      dtmStartDate = Utility.Parameters.Filter.TimeSpanStartDate
    Else
      dtmStartDate = dtmUpdateTime
    End If
    dtmBeginTime = DateAdd("d", -6, dtmUpdateTime.Date)
    ' The window starts at the earlier of the filter start date (or the update time when no filter
    ' date is on) and midnight six days before the update day. An update at 14:00 with no filter
    ' date therefore starts the window at 00:00 six days earlier, so the last seven days are
    ' always covered.
    If dtmBeginTime < dtmStartDate Then dtmStartDate = dtmBeginTime
    dtmEndTime = DateAdd("d", m_lngcNumberOfDays, dtmStartDate)
    m = New MEvStateDataPoints(dtmStartDate, dtmEndTime, Utility.Parameters.Filter.GetShift, styleId)
    If edi Is Nothing Then
      Return Nothing
    Else
      Select Case edi.Properties.ValueTypeId
        Case MEvConstants.EMEvValueTypeId.State
        Case Else
          Return Nothing
      End Select
      If TypeOf edi.Properties.ValueList Is MEvStateList Then
        With DirectCast(edi.Properties.ValueList, MEvStateList)
          ' Reloads the state values before categories are built from them.
          .Values.Refresh()
          Dim hasZeroValue As Boolean = False
          Dim stdMissingRule As Cht7DayDataCategory.EStandardMissingValueRule = Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue
          For Each sv As MEvStateValue In .Values
            m.Categories.AddCategoryState(sv.Number, sv.Description, sv.StandardMissingValueRule, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, MEvDataPoints.ESeriesCategory.Active)
            If sv.Number = 0 Then
              hasZeroValue = True
            End If
          Next sv
          ' When no state value uses number 0, a Missing category 0 is added for time with no
          ' data. It becomes the standard missing value only if no state value already took that
          ' role, and it never shows associated data.
          If Not hasZeroValue Then
            If m.Categories.StandardMissingValue Is Nothing Then
              stdMissingRule = Cht7DayDataCategory.EStandardMissingValueRule.IsStandardValue
            End If
            m.Categories.AddCategoryState(0, "Missing", stdMissingRule, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow, MEvDataPoints.ESeriesCategory.NoData)
          End If
        End With
      End If
      ' Publishes the chosen window for code that reads the effective dates.
      Utility.Parameters.EffectiveStartDate = m.StartDate
      Utility.Parameters.EffectiveEndDate = m.EndDate
      Utility.Parameters.EffectiveDateCalculationTime = dtmUpdateTime
      Return m
    End If
  End Function
  Public Sub Add(ByVal p As MEvStateDataPoint)
    _Items.Add(p)
  End Sub
  ''' <summary>
  ''' Returns False when the point is not in the list.
  ''' </summary>
  Public Function Remove(ByVal p As MEvStateDataPoint) As Boolean
    Return _Items.Remove(p)
  End Function

  ''' <summary>
  ''' Builds one series of segments for each day set up by Cht7DayDataPointsSet.Create. Events are
  ''' taken from the front of a copy of Items, and an event that runs past a day's end is put back
  ''' so that the next day continues it from its own start.
  ''' </summary>
  Public Function Make7DayDataPointsSet(ByVal dtmUpdateTime As DateTime) As Cht7DayDataPointsSet
    Dim bdps As ChtDataPoints = Nothing
    Dim blnHasPriorEvent As Boolean
    Dim dpsEvents As List(Of MEvStateDataPoint)
    Dim blnDurationsSpanned As Boolean
    Dim dtmDurationEnd As DateTime
    Dim dtmDurationBegin As DateTime
    Dim i As Integer
    Dim oDurations() As Cht7DayDataCategory.Times
    Dim MEvDP As MEvStateDataPoint
    Dim dur As Cht7DayDataCategory.Times
    Dim intCount As Integer
    Dim oDuration As Cht7DayDataCategory.Times
    Dim oEndDuration As Cht7DayDataCategory.Times
    Dim bdpd As ChtByDaysDataPoints
    Dim dp7DDP As Cht7DayDataPoints
    Dim iCategoryNumber As Integer
    Dim intPointCount As Integer
    Dim cat As Cht7DayDataCategory
    Dim dpLastDurationDataPoints As MEvStateDataPoint
    Dim r As Cht7DayDataPointsSet

    r = Cht7DayDataPointsSet.Create(ChtByDaysDataPoint.EDataClass.MachineEvent, MyBase.StartDate, MyBase.EndDate, MyBase.Shift, MyBase.Categories, MyBase.Style)
    Dim f As ChartFilter = Utility.Parameters.Filter
    If f Is Nothing Then
      Return Nothing

    Else
      dpsEvents = New List(Of MEvStateDataPoint)
      dpsEvents.AddRange(Me.Items)
      ' Read once so that every day is clipped at the same instant; a day still in progress ends
      ' now, so no future time is drawn.
      Dim dtmNow As DateTime = Now()

      For Each bdpd In r.DataPointsSet
        dp7DDP = TryCast(bdpd, Cht7DayDataPoints)
        dtmDurationBegin = dp7DDP.BeginTime
        dtmDurationEnd = dp7DDP.EndTime
        If dtmNow < dtmDurationEnd Then dtmDurationEnd = dtmNow
        intCount = 0
        dpLastDurationDataPoints = Nothing
        blnDurationsSpanned = False
        ' Runs while events remain and the day has time left; a spanning event ends the day early
        ' through Exit Do.
        Do Until Not (0 < dpsEvents.Count And dtmDurationBegin < dtmDurationEnd)
          ' Fresh per-event slots indexed by category number, so HighestNumber must cover every
          ' category number and ValueId used.
          ReDim oDurations(r.Categories.HighestNumber)
          MEvDP = dpsEvents.First()
          dpsEvents.Remove(MEvDP)
          If Not MEvDP Is Nothing Then
            ' The event starts at or after this day's end, so it belongs to a later day and is
            ' kept. Once any earlier event exists, the rest of this day is drawn as missing.
            If dtmDurationEnd <= MEvDP.StateStart Then
              'end of data and duration
              blnDurationsSpanned = True
              If blnHasPriorEvent And dtmDurationBegin < dtmDurationEnd Then
                'last duration -- end of data within duration
                oDuration.Init(dtmDurationBegin, dtmDurationEnd, MyBase.Style)
                bdps = Nothing
                dp7DDP.Add(dtmUpdateTime, oDuration.DisplayedStartTime, oDuration.EndTime, oDuration.DisplayedDuration, r.Categories.StandardMissingValue, bdps)
                dtmDurationBegin = dtmDurationEnd
              End If
            Else
              MEvDP = TryCast(MEvDP.ToCategorized(MyBase.Categories), MEvStateDataPoint)
              ' A gap before the event is drawn as missing. When an earlier event exists it is
              ' added directly; otherwise it goes into the missing category's slot and is emitted
              ' along with the event's own segment.
              If dtmDurationBegin < MEvDP.StateStart Then
                If blnHasPriorEvent Then
                  dur.Init(dtmDurationBegin, MEvDP.StateStart, MyBase.Style)
                  bdps = Nothing
                  dp7DDP.Add(dtmUpdateTime, dur.DisplayedStartTime, dur.EndTime, dur.DisplayedDuration, r.Categories.StandardMissingValue, bdps)
                Else
                  oDurations(r.Categories.StandardMissingValue.Number).Init(dtmDurationBegin, MEvDP.StateStart, MyBase.Style)
                End If
                dtmDurationBegin = MEvDP.StateStart
              End If
              ' GoodPartEnd events always run to the day's end, and StateEndElapsedTime events do
              ' so when they end after it. Any other role keeps the False set at the start of the
              ' day.
              Select Case MEvDP.EvDataRecord.Value.RoleId
                Case MEvConstants.EMEvValueRoleId.GoodPartEnd
                  blnDurationsSpanned = True
                Case MEvConstants.EMEvValueRoleId.StateEndElapsedTime
                  blnDurationsSpanned = dtmDurationEnd < MEvDP.StateEnd
              End Select
              ' A spanning event fills the rest of the day and stays queued. Otherwise its slot
              ' runs to StateEnd and the day continues from there; a zero-length record gives an
              ' empty slot.
              If blnDurationsSpanned Then
                oDurations(MEvDP.Category.Number).Init(dtmDurationBegin, dtmDurationEnd, MyBase.Style)
              Else
                oDurations(MEvDP.EvDataRecord.Value.ValueId).Init(dtmDurationBegin, MEvDP.StateEnd, MyBase.Style)
                dtmDurationBegin = MEvDP.StateEnd
              End If
              dpLastDurationDataPoints = MEvDP
            End If
            ' Emits each slot with a positive displayed duration, in category order. Session
            ' categories carry the underlying point only for ProductionAndUnscheduledDowntime and
            ' UnscheduledDowntime; Operator, Shift, Maintenance, Setup and ManualStateChange
            ' segments go out with no base points.
            For Each cat In r.Categories
              iCategoryNumber = cat.Number
              If 0 < oDurations(iCategoryNumber).DisplayedDuration.TotalSeconds Then
                bdps = Nothing
                Select Case cat.CategoryType
                  Case Cht7DayDataCategory.ECategoryType.Session
                    Select Case cat.SessionSeriesCategoryId
                      Case Cht7DayDataCategory.ESessionSeriesCategoryId.Operator, Cht7DayDataCategory.ESessionSeriesCategoryId.Shift
                      Case Cht7DayDataCategory.ESessionSeriesCategoryId.Maintenance, Cht7DayDataCategory.ESessionSeriesCategoryId.Setup, Cht7DayDataCategory.ESessionSeriesCategoryId.ManualStateChange
                      Case Cht7DayDataCategory.ESessionSeriesCategoryId.ProductionAndUnscheduledDowntime, Cht7DayDataCategory.ESessionSeriesCategoryId.UnscheduledDowntime
                        bdps = Me.ToBaseDataPoints(MEvDP)
                    End Select
                  Case Else
                    bdps = Me.ToBaseDataPoints(MEvDP)
                End Select
                dp7DDP.Add(dtmUpdateTime, oDurations(iCategoryNumber).DisplayedStartTime, oDurations(iCategoryNumber).EndTime, oDurations(iCategoryNumber).DisplayedDuration, cat, bdps)
              End If
            Next cat
            ' Stays True on later days once any event has been read, which switches gap handling
            ' from slots to direct missing segments.
            blnHasPriorEvent = True
          End If
          ' The spanning event goes back to the front so that the next day picks it up first.
          If blnDurationsSpanned Then
            If 0 < dpsEvents.Count Then
              dpsEvents.Insert(0, MEvDP)
            Else
              dpsEvents.Add(MEvDP)
            End If
            Exit Do
          End If
        Loop

        'add empty duration at end of source data
        If (dpLastDurationDataPoints Is Nothing AndAlso dtmDurationBegin < dtmDurationEnd) OrElse (blnHasPriorEvent AndAlso dpsEvents.Count = 0) Then
          ' Reached when the day had no event but still has time left, or when events ran out
          ' after at least one was read. The remainder of the day, from the last boundary reached,
          ' is drawn as missing.
          oEndDuration.Init(dtmDurationBegin, dtmDurationEnd, MyBase.Style)
          bdps = Nothing
          dp7DDP.Add(dtmUpdateTime, oEndDuration.DisplayedStartTime, oEndDuration.EndTime, oEndDuration.DisplayedDuration, r.Categories.StandardMissingValue, bdps)
        End If
      Next bdpd

      ' Pads every day with empty points up to the longest day's count: days with 3, 5 and 4
      ' points all end with 5.
      i = 0
      For Each bdpd In r.DataPointsSet
        intPointCount = bdpd.Points.Count
        If i < intPointCount Then i = intPointCount
      Next bdpd
      For Each bdpd In r.DataPointsSet
        dp7DDP = TryCast(bdpd, Cht7DayDataPoints)
        Do Until i <= dp7DDP.Points.Count
          dp7DDP.AddEmpty()
        Loop
      Next bdpd

      Return r
    End If
  End Function
  ''' <summary>
  ''' Wraps one point for a segment; a missing point gives an empty collection.
  ''' </summary>
  Private Overloads Function ToBaseDataPoints(ByVal dp As MEvStateDataPoint) As ChtDataPoints
    Dim bdps As New ChtDataPoints
    If Not dp Is Nothing Then bdps.Add(dp)
    Return bdps
  End Function
  Private Overloads Function ToBaseDataPoints(ByVal dps As List(Of MEvStateDataPoint)) As ChtDataPoints
    Dim bdps As New ChtDataPoints
    For Each dp As MEvStateDataPoint In dps
      bdps.Add(dp)
    Next dp
    Return bdps
  End Function
  ''' <summary>
  ''' Categorizes every item and leaves out those that cannot be categorized.
  ''' </summary>
  Private Function ToCategorizedList() As List(Of MEvStateDataPoint)
    Dim listDps As New List(Of MEvStateDataPoint)
    Dim dpCategory As MEvStateDataPoint
    For Each dp As MEvStateDataPoint In Me.Items
      dpCategory = TryCast(dp.ToCategorized(Me.Categories), MEvStateDataPoint)
      If Not dpCategory Is Nothing Then listDps.Add(dpCategory)
    Next dp
    Return listDps
  End Function

End Class
