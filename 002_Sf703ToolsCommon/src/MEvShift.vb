''' <summary>
''' The constructors of MEvShift and the time a span spends inside the shift. A shift that spans
''' midnight is kept with BeginTime before EndTime, so that BeginTime is the shift's end on the next
''' day and EndTime its start, as ToTitleText and TotalShiftTime read them: 22:00 to 06:00 is
''' kept as BeginTime 06:00 and EndTime 22:00.
''' </summary>
Partial Public Class MEvShift

  ''' <summary>
  ''' No shift: disabled, so it covers the whole day.
  ''' </summary>
  Private Sub New()
  End Sub

  Private Sub New(ByVal blnEnabled As Boolean, ByVal tsBeginTime As TimeSpan, ByVal tsEndTime As TimeSpan, ByVal blnSpansMidnight As Boolean)
    Enabled = blnEnabled
    SpansMidnight = blnSpansMidnight
    If blnSpansMidnight AndAlso tsEndTime < tsBeginTime Then
      BeginTime = tsEndTime
      EndTime = tsBeginTime
    Else
      BeginTime = tsBeginTime
      EndTime = tsEndTime
    End If
  End Sub

  ''' <summary>
  ''' The part of dtmBegin to dtmEnd that lies inside the shift on any day; the whole span when the
  ''' shift is disabled, and zero for an empty or reversed span. Example: 05:00 to 23:00 with a
  ''' 22:00 to 06:00 shift gives 2 hours.
  ''' </summary>
  Friend Function InShiftTime(ByVal dtmBegin As Date, ByVal dtmEnd As Date) As TimeSpan
    Dim tsWithin As TimeSpan = TimeSpan.Zero
    Dim dtmDay As Date
    Dim dtmFrom As Date
    Dim dtmTo As Date

    If dtmEnd <= dtmBegin Then Return TimeSpan.Zero
    If Not Enabled Then Return dtmEnd.Subtract(dtmBegin)
    ' Sum the overlap with BeginTime..EndTime of every day touched; for a shift spanning midnight
    ' that is the time outside the shift.
    dtmDay = dtmBegin.Date
    Do While dtmDay < dtmEnd
      dtmFrom = dtmDay.Add(BeginTime)
      If dtmFrom < dtmBegin Then dtmFrom = dtmBegin
      dtmTo = dtmDay.Add(EndTime)
      If dtmEnd < dtmTo Then dtmTo = dtmEnd
      If dtmFrom < dtmTo Then tsWithin = tsWithin.Add(dtmTo.Subtract(dtmFrom))
      dtmDay = dtmDay.AddDays(1)
    Loop
    If SpansMidnight Then
      Return dtmEnd.Subtract(dtmBegin).Subtract(tsWithin)
    Else
      Return tsWithin
    End If
  End Function
End Class
