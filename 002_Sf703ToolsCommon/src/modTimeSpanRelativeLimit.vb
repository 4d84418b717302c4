Imports Sf703ToolsCommon.Utility

#Region "Time Span Relative Limit Module"

''' <summary>
''' Every call to GetTimeSpanRelativeLimit recomputes all module-level boundaries from dtmNow, so
''' they describe the most recent call only.
''' </summary>
Friend Module modTimeSpanRelativeLimit

   '*  These member represent calculated time spans for the relative limit time spans.
   '*  They are all start of day times that begin at the start of the indicated interval.
   '*  The constants are all applicable to the time span type relative limit calculations.
   Private m_dtmToday As Date
   Private m_dtmThisWeek As Date
   Private m_dtmLastYearStart As Date
   Private m_dtmThisYearStart As Date
   Private m_dtmThisMonth As Date
   Private m_dtmLastMonth As Date
   Private m_dtmLast3Months As Date
   Private m_dtmLast12Months As Date
   Private m_dtmThisQuarter As Date
   Private m_dtmLastQuarter As Date
   Private m_dtmThisYearEnd As Date

   '*  The following module scope values are the preconstructed end points
   '*  for the relative limits.  Initially, they contain the start of the
   '*  month (as defined by the configuration) for each month starting with
   '*  two months prior to last year start and contining through all of
   '*  next year start.  If last year start is more than two months previous
   '*  the array must be extended.  If next year start is in more than 12
   '*  months then the array will be sufficient.
   '*  Quarters are similar, they start at last year start and run through next year start.
   Private Const m_intcMonthsPerYear As Integer = 12
   ''' <summary>
   ''' Month array layout: entries 0 to 11 hold the starts of last year's months and 12 to 23 this
   ''' year's, all ascending. The quarter array follows the same pattern with 0 to 3 and 4 to 7.
   ''' </summary>
   Private Const m_intcMonthsArrayUBound As Integer = (m_intcMonthsPerYear * 2) - 1
   Private m_adtmMonths(m_intcMonthsArrayUBound) As Date
   Private Const m_intcQuartersPerYear As Integer = 4
   Private Const m_intcQuartersArrayUBound As Integer = (m_intcQuartersPerYear * 2) - 1
   Private m_adtmQuarters(m_intcQuartersArrayUBound) As Date

   '*  This constant is used to handle advancing by quarters.
   Private Const m_intcMonthsPerQuarter As Integer = 3

   '*  This constant is used in calculating fiscal quarter week offsets.
   Private Const m_intcWeeksPerFiscalQuarter As Integer = 13

   '------------------------------------------------------------
   '*  Function:    GetTimeSpanRelativeLimit
   '*
   '*  Purpose:  Return the start and preferably end limit for
   '*     the specified relative time span option.  The result is
   '*     determined as being based on the time configuration
   '*     with THIS under adjustment scheme.
   '*
   '*  Arguments:
   '*     ByVal  - dtmNow - the time around which the time span should be centered
   '*     ByVal  - enmChoice - the interval choice to be handled
   '*     ByVal  - enmStartOfDayTimeStyle - the style being used for
   '*        time of day adjustment of date ranges for filtering.
   '*     ByVal  - enmYearQuarterMonthStyle - the style being used for
   '*        Year, Quarter or Month time span division.
   '*     ByRef  - rdtmStart - receives the start of the time span if
   '*        able to select the time span.
   '*     ByRef  - rblnEnd - receives an indication of whether
   '*        a sensible end of the time span was provided based on
   '*        the choice made.
   '*     ByRef  - rdtmEnd - receives the end of the time span if
   '*        rblnEnd is True.
   '*
   '*  Returns:  True if the enmChoice can be processed.
   '*
   '------------------------------------------------------------
   Public Function GetTimeSpanRelativeLimit(ByVal dtmNow As Date, _
                                            ByVal enmChoice As ChartFilterTimeSpan.ETimeSpanChoice, _
                                            ByVal enmStartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum, _
                                            ByVal enmYearQuarterMonthStyle As ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum, _
                                            ByRef rdtmStart As Date, _
                                            ByRef rblnEnd As Boolean, _
                                            ByRef rdtmEnd As Date) As Boolean
      '*  Ensure that the time span definitions have been made
      '*  for the reference time.
      UpdateTimeSpans(dtmNow, enmStartOfDayTimeStyle, enmYearQuarterMonthStyle)

      '*  Select the handling based the possible selection.
      Dim blnEndProvided As Boolean
      ' rdtmStart is set for every handled choice. rdtmEnd is written only when an end exists and
      ' otherwise keeps the caller's value, so test rblnEnd first. An unhandled choice returns
      ' False without touching any ByRef argument, though the module boundaries have already been
      ' refreshed.
      Select Case enmChoice
         Case ChartFilterTimeSpan.ETimeSpanChoice.Today
            '*  Objective = "Current interval"
            rdtmStart = m_dtmToday
         Case ChartFilterTimeSpan.ETimeSpanChoice.Yesterday
            '*  Objective = "Previous interval"
            rdtmStart = DateAdd("d", -1, m_dtmToday)
            rdtmEnd = m_dtmToday
            blnEndProvided = True
         ' Open-ended from six days back, so the seven days include today. Last8Days instead
         ' covers the seven whole days before today and ends at today's start.
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last7Days
            rdtmStart = DateAdd("d", -6, m_dtmToday)
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last8Days
            rdtmStart = DateAdd("d", -7, m_dtmToday)
            rdtmEnd = m_dtmToday
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.ThisWeek
            '*  Objective = "Current interval"
            rdtmStart = m_dtmThisWeek
         Case ChartFilterTimeSpan.ETimeSpanChoice.LastWeek
            '*  Objective = "Previous interval"
            rdtmStart = DateAdd("ww", -1, m_dtmThisWeek)
            rdtmEnd = m_dtmThisWeek
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last4Weeks
            '*  Objective = "Last interval extended to apply"
            rdtmStart = DateAdd("ww", -4, m_dtmThisWeek)
            rdtmEnd = m_dtmThisWeek
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last13Weeks
            '*  Objective = "Last interval extended to apply"
            rdtmStart = DateAdd("ww", -13, m_dtmThisWeek)
            rdtmEnd = m_dtmThisWeek
            blnEndProvided = True
         ' Last year's length decides, not this year's. It goes 53 weeks back only when last year
         ' start to this year start exceeds 366 days, e.g. 371; calendar years of 365 or 366 days
         ' always give 52.
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last52Weeks
            '*  Last 52/53 weeks.
            If IsLongYear(m_dtmLastYearStart, m_dtmThisYearStart) Then
               rdtmStart = DateAdd("ww", -53, m_dtmThisWeek)
            Else
               rdtmStart = DateAdd("ww", -52, m_dtmThisWeek)
            End If
            rdtmEnd = m_dtmThisWeek
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.ThisYear
            '*  Objective = "Current interval"
            rdtmStart = m_dtmThisYearStart
         Case ChartFilterTimeSpan.ETimeSpanChoice.LastYear
            '*  Objective = "Previous interval"
            rdtmStart = m_dtmLastYearStart
            rdtmEnd = m_dtmThisYearStart
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.ThisMonth
            '*  Objective = "Current interval"
            rdtmStart = m_dtmThisMonth
         Case ChartFilterTimeSpan.ETimeSpanChoice.LastMonth
            '*  Objective = "Previous interval"
            rdtmStart = m_dtmLastMonth
            rdtmEnd = m_dtmThisMonth
            blnEndProvided = True
         ' Three whole months before the current one. With this month at index 14, the start is
         ' index 11, last year's final month.
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last3Months
            '*  Objective = "Last interval extended to apply"
            rdtmStart = m_dtmLast3Months
            rdtmEnd = m_dtmThisMonth
            blnEndProvided = True
         ' With this month at index 14, the start is index 2, the same month of last year.
         Case ChartFilterTimeSpan.ETimeSpanChoice.Last12Months
            '*  Objective = "Last interval extended to apply"
            rdtmStart = m_dtmLast12Months
            rdtmEnd = m_dtmThisMonth
            blnEndProvided = True
         Case ChartFilterTimeSpan.ETimeSpanChoice.ThisQuarter
            '*  Objective = "Current interval"
            rdtmStart = m_dtmThisQuarter
         Case ChartFilterTimeSpan.ETimeSpanChoice.LastQuarter
            '*  Objective = "Previous interval"
            rdtmStart = m_dtmLastQuarter
            rdtmEnd = m_dtmThisQuarter
            blnEndProvided = True
         Case Else
            '*  Cannot handle something wasn't planned for.
            Return False
      End Select

        '*  Signal that the start/end information has been developed.
        rblnEnd = blnEndProvided
        Return True

    End Function

   ''' <summary>
   ''' Example: a 364-day fiscal year is short and a 371-day one is long.
   ''' </summary>
   Private Function IsLongYear(ByVal dtmStart As Date, ByVal dtmEnd As Date) As Boolean
      '*  Return an indication of whether the specified start and end date have a difference
      '*  of more than 366 days indicating that the year in question is a long (53 week) year.
        Return (366 < DateDiff("d", dtmStart, dtmEnd))
    End Function

    ''' <summary>
    ''' Week offset from the quarter start to the start of its second (intMonthInQuarter 1) or third
    ''' (2) month. Weeks_4_5_4 gives 4 and 9, Weeks_5_4_4 gives 5 and 9, and any other value gives 4 and 8. The
    ''' quarter's first month, 0, falls through to 0.
    ''' </summary>
    Private Function MonthInQuarterToFiscalQuarterMonthFirstWeekOffset(ByVal intMonthInQuarter As Integer, ByVal enmQML As ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum) As Integer
        '*  Return the FQ/FM First week offset for the specified relative month into
        '*  its fiscal quarter.
        Select Case intMonthInQuarter
            Case 1
                Select Case enmQML
                    Case ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_4_5_4
                        Return 4
                    Case ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_5_4_4
                        Return 5
                    Case Else
                        Return 4
                End Select
            Case 2
                Select Case enmQML
                    Case ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_4_5_4
                        Return 9
                    Case ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_5_4_4
                        Return 9
                    Case Else
                        Return 8
                End Select
        End Select
        '*  Didn't we figure out the month/QML combination.  Return something
        Return 0
    End Function

    ''' <summary>
    ''' The same for the fourth quarter of a long year, which has 53 - 39 = 14 weeks; enmQML plays
    ''' no part here. Weeks_5_4_5 gives 5 and 9 (months of 5-4-5 weeks), Weeks_5_5_4 gives 5 and 10 (5-5-4),
    ''' and any other value gives 4 and 9 (4-5-5).
    ''' </summary>
    Private Function MonthInQuarterToLongFiscal4thQuarterMonthFirstWeekOffset(ByVal intMonthInQuarter As Integer, ByVal enmL4QML As ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum) As Integer
        '*  Return the FQ/FM First week offset for the specified relative month into
        '*  its fiscal quarter.
        Select Case intMonthInQuarter
            Case 1
                Select Case enmL4QML
                    Case ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_5_4_5, _
                         ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_5_5_4
                        Return 5
                    Case Else
                        Return 4
                End Select
            Case 2
                Select Case enmL4QML
                    Case ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_5_4_5
                        Return 9
                    Case ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_5_5_4
                        Return 10
                    Case Else
                        Return 9
                End Select
        End Select
        '*  Didn't we figure out the month/L4QML combination.  Return something
        Return 0
    End Function

   ''' <summary>
   ''' Returns weeks from the fiscal year start to the start of month intOffsetMonth (0 to 11):
   ''' quarter index times 13 plus the in-quarter offset. Example: month 4 with Weeks_4_5_4 gives 13 + 4 =
   ''' 17, and month 10 of a long year with Weeks_5_5_4 gives 39 + 5 = 44.
   ''' </summary>
   Private Function MonthOffsetToFiscalMonthFirstWeekOffset(ByVal intOffsetMonth As Integer, _
                                                             ByVal blnIsLongYear As Boolean, _
                                                             ByVal enmQML As ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum, _
                                                             ByVal enmL4QML As ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum) As Integer
      '*  Return the fiscal quarter month offset in weeks based on the month offset, year
      '*  type and fiscal quarter month definition choice.
      '*
      '*  If the offset is for a month with a beginning start year then return zero.
      '*  We don't try to handle Month FM First handling for fiscal year starting with
      '*  a named nominal show.
      If (intOffsetMonth >= m_intcMonthsPerYear) _
      Or (intOffsetMonth < 0) Then
         ' An offset outside 0 to 11 maps to week 0, the year start itself.
         Return 0
      End If

      '*  Get the components of the offset and their options.
      Dim intQuarterOffset As Integer = intOffsetMonth \ m_intcMonthsPerQuarter
      Dim intMonthInQuarter As Integer = intOffsetMonth Mod m_intcMonthsPerQuarter
      ' Only quarter index 3 (months 9 to 11) of a long year uses the long fourth-quarter table.
      Dim blnUseL4QML As Boolean = (2 < intQuarterOffset) AndAlso blnIsLongYear
      Dim intMonthInQuarterOffset As Integer
      If blnUseL4QML Then
         intMonthInQuarterOffset = MonthInQuarterToLongFiscal4thQuarterMonthFirstWeekOffset( _
            intMonthInQuarter, enmL4QML)
      Else
         intMonthInQuarterOffset = MonthInQuarterToFiscalQuarterMonthFirstWeekOffset( _
          intMonthInQuarter, enmQML)
      End If

      '*  Return the calculated offset.
      Return (intQuarterOffset * m_intcWeeksPerFiscalQuarter) + intMonthInQuarterOffset

    End Function

    ''' <summary>
    ''' Only the four week-based styles are handled, and any other returns dtmReference unchanged.
    ''' The result keeps dtmReference's time of day, which is midnight for the DateSerial values
    ''' callers pass.
    ''' </summary>
    Private Function ReferenceDateToYearStart(ByVal dtmReference As Date) As Date
        '*  Given a reference date for the configured definitions of Fiscal Year
        '*  Year begins and Month begins to determine the inclusive first date and
        '*  time of the containing Year.
        '*  N.B.:  Reference time is assumed to take care of Start-of-Day and other
        '*  time considerations.  At this point, we're dealing with the date and time of
        '*  the Start-of-Date as modified by the consideration of Start-of-Date.  The
        '*  time value of the resulting year start is that of the passed in reference
        '*  date.
        Select Case MyData.Configuration.ReportFilterFiscalYearStyle
            Case ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearEndsWithNamedMonthLastFullWeek
                Return ReferenceDateToYearStartEndWithNamedMonthLastWeekday(dtmReference)
            Case ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearEndsWithNamedMonthNearestWeekday
                Return ReferenceDateToYearStartEndWithNamedMonthNearestWeekDay(dtmReference)
            Case ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearStartsWithNamedMonthFirstFullWeek
                Return ReferenceDateToYearStartStartWithNamedMonthFirstFullWeek(dtmReference)
            Case ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearStartsWithNamedMonthFirstWeekContaining4Days
                Return ReferenceDateToYearStartStartWithNamedMonthFirstWeekContaining4Days(dtmReference)
            Case Else
                '*  Can't do it.  Perhaps the calling function handles the specific case of
                '*  CalendarYearUsesCalendarMonths.
                Return dtmReference
        End Select
    End Function

    Private Function ReferenceDateToYearStartEndWithNamedMonthLastWeekday(ByVal dtmReferenceFirst As Date) As Date
        '*  Given a reference of the date of the first day of the month
        '*  configured to be the last expected month of the Fiscal Year
        '*  determine the week within it as identified by the last
        '*  configured weekday containing or immediately preceding it and
        '*  return the start of that week plus one day (the day following
        '*  the configured last day).
        Dim enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum = _
           MyData.Configuration.ReportFilterLastDayOfWeek
        Dim enmLastDay As FirstDayOfWeek = _
           SfConstants.ReportFilterDayOfWeekIdToFirstDayOfWeek(enmDayOfWeekId)

        '*  This function presumes that the configured day of week comes
        '*  before the year begins date in the week.
        Dim dtmWeekLastDate As Date
        Dim dtmWeekFirstDate As Date
        Dim dtmYearStart As Date

        '*  Roll the reference date back to the day before the start of the named
        '*  month so that we get the end of the last week before it.
        dtmWeekLastDate = DateAdd("d", -1, dtmReferenceFirst)

        '*  Roll back so as to be the Configure Last Day Of Week of the fiscal year
        '*  contianing or preceding dtmDate.  If dtmDate is on the configured first
        '*  day of week then the answer is the day before this day as the first day of
        '*  the year is the first day after the last day of the immediately prior year.
        Dim intWeekday As Integer = Weekday(dtmWeekLastDate, enmLastDay)
        ' Weekday returns 1 on the enmLastDay day, so this lands on the latest such day on or
        ' before the day preceding the reference month. Example with Saturday: a Tuesday gives 4,
        ' we go back 3 days to Saturday, and the year starts on the Sunday after. If that day is
        ' already a Saturday, the year starts on dtmReferenceFirst itself.
        dtmWeekFirstDate = DateAdd("d", 1 - intWeekday, dtmWeekLastDate)
        dtmYearStart = DateAdd("d", 1, dtmWeekFirstDate)

        '*  Return the year start.
        Return dtmYearStart

    End Function

    Private Function ReferenceDateToYearStartEndWithNamedMonthNearestWeekDay(ByVal dtmReferenceFirst As Date) As Date
        '*  Given the date of the first day of the month configured to be
        '*  the last month of the Fiscal Year determine theweek within it as
        '*  identified by the configured last day of week and return the
        '*  start of that week plus one day (the day following the last day
        '*  of the week).
        Dim enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum = _
           MyData.Configuration.ReportFilterLastDayOfWeek
        Dim enmLastDay As FirstDayOfWeek = _
           SfConstants.ReportFilterDayOfWeekIdToFirstDayOfWeek(enmDayOfWeekId)

        Dim dtmWeekLastDate As Date
        Dim dtmWeekFirstDate As Date
        Dim dtmYearStart As Date

        '*  Roll the reference date back to the day before the start of the named
        '*  month so that we get the end of the last week before it.
        dtmWeekLastDate = DateAdd("d", -1, dtmReferenceFirst)

        '*  Roll back so as to be the fiscal year week containing dtmDate.
        Dim intWeekday As Integer = Weekday(dtmWeekLastDate, enmLastDay)
        ' Picks the enmLastDay day nearest to the day before the reference month. At Weekday 5 to
        ' 7 the next one is 3 to 1 days ahead, closer than going back 4 to 6 days. At 4, going
        ' back 3 beats going forward 4. Example with Saturday: a Wednesday gives 5 and moves
        ' forward 3 days, and a Tuesday gives 4 and moves back 3. The year start therefore lies
        ' within 3 days either side of dtmReferenceFirst.
        If 4 < intWeekday Then
            '*  After the 4th day of the week.  Advance to the next week and return
            '*  the next day as the start of the year.
            dtmWeekFirstDate = DateAdd("d", 8 - intWeekday, dtmWeekLastDate)
        Else
            '*  On or before the 4th day of the week.  Roll back to the week's start
            '*  and return the next day as the start of the year.
            dtmWeekFirstDate = DateAdd("d", 1 - intWeekday, dtmWeekLastDate)
        End If
        dtmYearStart = DateAdd("d", 1, dtmWeekFirstDate)

        '*  Return the year start.
        Return dtmYearStart

    End Function

    Private Function ReferenceDateToYearStartStartWithNamedMonthFirstFullWeek(ByVal dtmReference As Date) As Date
        '*  Given a reference date that is assumed to be on the first day of the
        '*  month configured to be the first month of the year, determine the
        '*  week including the date and if its configured first day of week comes
        '*  before the reference date then return the day immediately after
        '*  the containing week's configured last day of the week (i.e. the first
        '*  date of a new week).
        Dim enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum = _
           MyData.Configuration.ReportFilterFirstDayOfWeek
        Dim enmFirstDay As FirstDayOfWeek = _
           SfConstants.ReportFilterDayOfWeekIdToFirstDayOfWeek(enmDayOfWeekId)

        '*  Roll the reference date to the configured first day of week or forward and
        '*  then back to configured weekday, as needed to find the week containing the
        '*  reference date.
        Dim intWeekday As Integer = Weekday(dtmReference, enmFirstDay)
        ' The year starts on the first enmFirstDay day on or after dtmReference. Example with
        ' Monday: a Wednesday gives 3 and advances 5 days, and a Monday is returned as is.
        If 1 < intWeekday Then
            '*  After the configured first day.  Advance to the first day of the
            '*  next week and return it as the start of the year.
            Return DateAdd("d", 8 - intWeekday, dtmReference)

        End If
        Return dtmReference
    End Function

    Private Function ReferenceDateToYearStartStartWithNamedMonthFirstWeekContaining4Days(ByVal dtmReference As Date) As Date
        '*  Given a reference date that is assumed to be on the first day of the
        '*  month configured to be the first month of the year, determine the
        '*  week including the date and if its configured first weekday occurs
        '*  more than three days prior to the reference date then return the
        '*  first day of the next week (the week with the first weekday after
        '*  the reference date).
        Dim enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum = _
           MyData.Configuration.ReportFilterFirstDayOfWeek
        Dim enmFirstDay As FirstDayOfWeek = _
           SfConstants.ReportFilterDayOfWeekIdToFirstDayOfWeek(enmDayOfWeekId)

        '*  Determine the weekday of dtmReference.  If it is more than three days after
        '*  the configured week starting weekday then return the first date of the
        '*  next week, otherwise return the first date of the configured first
        '*  day of the week containing the reference day.
        Dim intWeekday As Integer = Weekday(dtmReference, enmFirstDay)
        ' The week containing dtmReference belongs to the new year when at least 4 of its days
        ' fall on or after dtmReference, which is Weekday 1 to 4, so the year may start up to 3
        ' days before it. With Monday as enmFirstDay and January as the first month, this matches
        ' the ISO 8601 week-year start. Example: a Thursday gives 4 and goes back 3 days, and a
        ' Friday gives 5 and goes forward 3.
        If intWeekday > 4 Then
            '*  5th day or later of the week.  Go to next week and return the first day of it.
            Return DateAdd("d", 8 - Weekday(dtmReference, enmFirstDay), dtmReference)

        Else
            '*  1st through 4th day of the week.  Stay with the current week and return
            '*  its configured first day of the week.
            Return DateAdd("d", 1 - Weekday(dtmReference, enmFirstDay), dtmReference)

        End If

    End Function

   ''' <summary>
   ''' Only the ReportStartOfDay style changes the value. The configured time of day is added to
   ''' dtmValue, which callers pass at midnight. Example: with 06:00 configured, day D becomes D at
   ''' 06:00. Callers step back themselves when the result lies after their reference time. Any
   ''' other style returns dtmValue unchanged.
   ''' </summary>
   Private Function StartOfDayTime(ByVal dtmValue As Date, ByVal enmStartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum) As Date
      '*  Return the adjusted time value based on the the specified value and the configuraation
      '*  parameters of configured time of day of the Start-of-Day and Start-of-Day-Reporting.

      '*  The reporting Start-of-Date is later in the day than midnight, use its time.
      Select Case enmStartOfDayTimeStyle
         Case ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum.ReportStartOfDay
            '*  Update the time of day of the start of the day in the result
            '*  value.
            Dim dtmStartOfReportsDay As Date = MyData.Configuration.ReportFilterStartOfDayTime
            dtmValue += dtmStartOfReportsDay.TimeOfDay
         Case Else
            '*  No changes
      End Select

      '*  Return the result.
      Return dtmValue
   End Function

    Private Sub UpdateTimeSpans(ByVal dtmNow As Date, _
                                ByVal enmStartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum, _
                                ByVal enmYearQuarterMonthStyle As ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum)
        '*  Update the reference date and time values for timespan limitvalues.
        '*  This must be done each time the time span division type is fiscal
        '*  and the configured style has changed becaus these boundaries
        '*  depend on actual configuration that may have changed.  Or when the
        '*  reference time value has moved to after a point at which they
        '*  were being expected (not including initially when their values are dates
        '*  and the reference time will be after the start of day of this date).
      m_dtmToday = dtmNow.Date
      m_dtmToday = StartOfDayTime(m_dtmToday, enmStartOfDayTimeStyle)
        ' After this, today's start is never later than dtmNow. One day back is enough because the
        ' added time is under 24 hours.
        If m_dtmToday > dtmNow Then m_dtmToday = DateAdd("d", -1, m_dtmToday)

        '*  Re/set the current week start date and time.  Include
        '*  the dtmStartOfReportsDay time onto the new start of
        '*  the current week.
      Dim enmfirstDay As FirstDayOfWeek
      Dim enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum
      enmDayOfWeekId = MyData.Configuration.ReportFilterFirstDayOfWeek
      enmfirstDay = SfConstants.ReportFilterDayOfWeekIdToFirstDayOfWeek(enmDayOfWeekId)
      m_dtmThisWeek = dtmNow.Date
      ' Weekday returns 1 on the enmfirstDay day, so this backs up to the latest such day on or
      ' before dtmNow. Example with Monday: a Thursday gives 4 and goes back 3 days.
      m_dtmThisWeek = DateAdd("d", 1 - Weekday(m_dtmThisWeek, enmfirstDay), m_dtmThisWeek)
      m_dtmThisWeek = StartOfDayTime(m_dtmThisWeek, enmStartOfDayTimeStyle)
        ' Steps back a whole week when the start-of-day time puts this week's start after dtmNow,
        ' as early on the week's first day.
        If m_dtmThisWeek > dtmNow Then m_dtmThisWeek = DateAdd("d", -7, m_dtmThisWeek)

        '*  Handoff to the separate completely isolated place to update
        '*  time span limits for fiscal periods as boundaries that are dependent
        '*  on the fiscal type and style of year.  For the time being (the implementor
        '*  forgot at the moment why), this function will maintain that the Year and Quarter
        '*  have to be calculated that way even if the fiscal year uses calendar month
      Select Case enmYearQuarterMonthStyle
         Case ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum.Fiscal
            Select Case MyData.Configuration.ReportFilterFiscalYearStyle
               Case ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearEndsWithNamedMonthLastFullWeek, _
                    ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearEndsWithNamedMonthNearestWeekday, _
                    ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearStartsWithNamedMonthFirstFullWeek, _
                    ZenvoRio.Configuration.ReportFilterFiscalYearStyleIdEnum.FiscalYearStartsWithNamedMonthFirstWeekContaining4Days
                  UpdateTimeSpansFiscalYearFiscalMonths(dtmNow, enmStartOfDayTimeStyle)
               Case Else
                  UpdateTimeSpansFiscalYearCalendarMonths(dtmNow, enmStartOfDayTimeStyle, MyData.Configuration.ReportFilterFiscalYearPeriod + 1)
            End Select
         Case Else
            UpdateTimeSpansFiscalYearCalendarMonths(dtmNow, enmStartOfDayTimeStyle, 1)
      End Select

      '*  Loop through the array of month start dates (which applies for both
      '*  calendar and fiscal months within the Year month) to locate the
      '*  last start date that is not after the reference time.  If dealing with
      '*  calendar months then dtmNow can be assume to already be the first of the
      '*  month (its start-of-date time value) as adjusted by the start-
      '*  of-date time value of the Configuration.
      '*
      '*  If it isn't passed all of them then the last entry can be assumed
      '*  to apply and either the last entry or the prior to the next when
      '*  picking two month prior to the current month (these are never used
      '*  for calendar or fiscal periods involving incomplete years) no start
      '*  of the current month time will involve the array of incomplete Year months.
        Dim blnFound As Boolean
        Dim intMonths As Integer
        ' Finds the first month start after dtmNow, and the entry before it is this month. Entry
        ' 12 is this year's start, which was chosen so it is not after dtmNow, so intThisMonth
        ' stays in 12 to 23 and the -1, -3 and -12 lookups stay inside the array. If dtmNow is
        ' past every entry, the final month of this year (23) is used.
        For intMonths = LBound(m_adtmMonths) To UBound(m_adtmMonths)
            If dtmNow < m_adtmMonths(intMonths) Then
                blnFound = True
                Exit For
            End If
        Next
        Dim intThisMonth As Integer
        If blnFound Then
            intThisMonth = intMonths - 1
        Else
            intThisMonth = m_intcMonthsArrayUBound
        End If

        '*  Update the dtm member values according to what it picks up.
      m_dtmThisMonth = m_adtmMonths(intThisMonth)
      m_dtmLastMonth = m_adtmMonths(intThisMonth - 1)
      m_dtmLast3Months = m_adtmMonths(intThisMonth - 3)
      m_dtmLast12Months = m_adtmMonths(intThisMonth - m_intcMonthsPerYear)

      '*  Loop through the array of quarter start dates to locate the
      '*  last start date that is not after the reference time.
      '*  If it isn't passed all of them then the last entry can be assumed
      '*  to apply and either the last entry will pass back the index
      '*  of the next one that is the start of the next thing after the last year.
        Dim intQuarters As Integer
        Dim intThisQuarter As Integer
        blnFound = False
        ' Same search over quarters: entry 4 is this year's start, so intThisQuarter stays in 4 to
        ' 7 and the last-quarter lookup stays in range. Past every entry gives 7.
        For intQuarters = LBound(m_adtmQuarters) To UBound(m_adtmQuarters)
            If dtmNow < m_adtmQuarters(intQuarters) Then
                blnFound = True
                Exit For
            End If
        Next
        If blnFound Then
            intThisQuarter = intQuarters - 1
        Else
            intThisQuarter = m_intcQuartersArrayUBound
        End If

        '*  Now that we know the index of the last thing started before now,
        '*  set the Last and Current Quarter dates according to the values
        '*  before and at the index.
        m_dtmThisQuarter = m_adtmQuarters(intThisQuarter)
      m_dtmLastQuarter = m_adtmQuarters(intThisQuarter - 1)
   End Sub

    ''' <summary>
    ''' intFirstMonth is 1-based, and 1 gives calendar years. If the year start in dtmNow's calendar
    ''' year, with its start-of-day time, is still ahead, the previous year is used.
    ''' </summary>
    Private Sub UpdateTimeSpansFiscalYearCalendarMonths(ByVal dtmNow As Date, ByVal enmStartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum, ByVal intFirstMonth As Integer)
        '*  The fiscal years are just the calendar year beginning on the inptut month.

        '*  Use the application configuration to establish the start day of the week
        '*  being used.
        Dim intYear As Integer = dtmNow.Year
        Dim dtmYearStart As Date = DateSerial(intYear, intFirstMonth, 1)
      m_dtmThisYearStart = StartOfDayTime(dtmYearStart, enmStartOfDayTimeStyle)
        If m_dtmThisYearStart > dtmNow Then
            intYear -= 1
            dtmYearStart = DateSerial(intYear, intFirstMonth, 1)
            m_dtmThisYearStart = StartOfDayTime(dtmYearStart, enmStartOfDayTimeStyle)
        End If
        ' Last year always starts twelve calendar months earlier, so its months fill indexes 0 to
        ' 11 directly before this year's.
        Dim dtmLastYearStart As Date = DateAdd("m", -m_intcMonthsPerYear, dtmYearStart)
      m_dtmLastYearStart = StartOfDayTime(dtmLastYearStart, enmStartOfDayTimeStyle)

      Dim intMonth As Integer
        For intMonth = 0 To 11
            m_adtmMonths(intMonth) = StartOfDayTime(DateAdd("m", intMonth, dtmLastYearStart), enmStartOfDayTimeStyle)
            m_adtmMonths(m_intcMonthsPerYear + intMonth) = StartOfDayTime(DateAdd("m", intMonth, dtmYearStart), enmStartOfDayTimeStyle)
        Next

      Dim intQuarter As Integer
        For intQuarter = 0 To 3
            m_adtmQuarters(intQuarter) = StartOfDayTime(DateAdd("m", (intQuarter * m_intcMonthsPerQuarter), dtmLastYearStart), enmStartOfDayTimeStyle)
            m_adtmQuarters(m_intcQuartersPerYear + intQuarter) = StartOfDayTime(DateAdd("m", (intQuarter * m_intcMonthsPerQuarter), dtmYearStart), enmStartOfDayTimeStyle)
        Next
    End Sub

    ''' <summary>
    ''' Tries the fiscal year whose named month falls in dtmNow's calendar year. If that year has
    ''' not started yet, it becomes this year's end and the previous one is used. Otherwise the
    ''' following year supplies the end. m_dtmThisYearEnd is needed here only to decide whether this
    ''' year is long.
    ''' </summary>
    Private Sub UpdateTimeSpansFiscalYearFiscalMonths(ByVal dtmNow As Date, _
                                                      ByVal enmStartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum)
        '*  The fiscal years are fiscal years built out of calendar or
        '*  fiscal months beginning with the configured year begin month.

        '*  Get the current year as numeric value and starting month as numeric
        '*  value.  Use these to get the start of the the current fiscal
        '*  year by configuration choice, date of the first day of the month and
        '*  the time of day of the start of the day.
        Dim intYear As Integer = Year(dtmNow)
        Dim intMonth As Integer = MyData.Configuration.ReportFilterFiscalYearPeriod + 1
        Dim dtmYearStart As Date = DateSerial(intYear, intMonth, 1)
        Dim dtmStartOfNominalYearFromCenter As Date = ReferenceDateToYearStart(dtmYearStart)
      Dim dtmInclusiveYearStart As Date = StartOfDayTime(dtmStartOfNominalYearFromCenter, enmStartOfDayTimeStyle)
        If dtmInclusiveYearStart > dtmNow Then
            '*  The year we came up with started in the future so as to not include the
            '*  current day.  Roll back a year to start the last interval.
            intYear -= 1
            m_dtmThisYearEnd = dtmInclusiveYearStart
            dtmYearStart = DateSerial(intYear, intMonth, 1)
         dtmStartOfNominalYearFromCenter = ReferenceDateToYearStart(dtmYearStart)
         m_dtmThisYearStart = StartOfDayTime(dtmStartOfNominalYearFromCenter, enmStartOfDayTimeStyle)
        Else
            '*  This year start includes the current day, store it and generate
            '*  next year start in dtmYearEnd as next year end
         m_dtmThisYearStart = dtmInclusiveYearStart
         dtmYearStart = DateSerial(intYear + 1, intMonth, 1)
            Dim dtmThisYearEnd As Date = ReferenceDateToYearStart(dtmYearStart)
         m_dtmThisYearEnd = StartOfDayTime(dtmThisYearEnd, enmStartOfDayTimeStyle)
        End If

      '*  Now use the preceding year as the base for year start to generate last year
      '*  start with its time of day.  Once that is accomplished we have the needed dtm members
      '*  for this and last year.
      dtmYearStart = DateSerial(intYear - 1, intMonth, 1)
      Dim dtmLastYearFromCenter As Date = ReferenceDateToYearStart(dtmYearStart)
      m_dtmLastYearStart = StartOfDayTime(dtmLastYearFromCenter, enmStartOfDayTimeStyle)

        '*  Get the fiscal quarter month options that are possible.
        Dim enmQML As ZenvoRio.Configuration.ReportFilterFiscalQuarterMonthLengthsIdEnum = _
           MyData.Configuration.ReportFilterFiscalQuarterMonthLengths
        Dim enmL4QML As ZenvoRio.Configuration.ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum = _
           MyData.Configuration.ReportFilterLongFiscal4thQuarterMonthLengths

        '*  Get indicators of whether last and this year are long.
        Dim blnLastLong As Boolean = IsLongYear(m_dtmLastYearStart, m_dtmThisYearStart)
        Dim blnThisLong As Boolean = IsLongYear(m_dtmThisYearStart, m_dtmThisYearEnd)

        '*  Populate the month and quarters for last and this year.  The fiscal year
        '*  start and month span is first week relative, and they will be constructed
        '*  so as to force that condition to occur.
        Dim intOffsetMonth As Integer
        For intOffsetMonth = 0 To 11
            Dim intOffset As Integer = _
               MonthOffsetToFiscalMonthFirstWeekOffset(intOffsetMonth, _
                                                       blnLastLong, _
                                                       enmQML, enmL4QML)
         ' Months are laid out in whole weeks from the unadjusted year start and then given the
         ' start-of-day time, so entry 0 matches m_dtmLastYearStart and entry 12 matches
         ' m_dtmThisYearStart.
         m_adtmMonths(intOffsetMonth) = _
            StartOfDayTime(DateAdd("ww", intOffset, dtmLastYearFromCenter), enmStartOfDayTimeStyle)

         intOffset = _
            MonthOffsetToFiscalMonthFirstWeekOffset(intOffsetMonth, _
                                                    blnThisLong, _
                                                    enmQML, enmL4QML)
         m_adtmMonths(m_intcMonthsPerYear + intOffsetMonth) = _
            StartOfDayTime(DateAdd("ww", intOffset, dtmStartOfNominalYearFromCenter), enmStartOfDayTimeStyle)
      Next

      '*  Stuff the Quarter values by using the month array quarter divisions.
      '*  This approach depends on the quarter season month filter start dates
      '*  exactly matching the first month of its quarter.
      Dim intOffsetQuarter As Integer
      ' Each quarter's first month has an in-quarter offset of 0, so months 0, 3, 6 and 9 of each
      ' year start exactly on the 13-week quarter boundaries and can be copied.
      For intOffsetQuarter = 0 To 3
         m_adtmQuarters(intOffsetQuarter) = m_adtmMonths(intOffsetQuarter * m_intcMonthsPerQuarter)
         m_adtmQuarters(m_intcQuartersPerYear + intOffsetQuarter) = m_adtmMonths(m_intcMonthsPerYear + (intOffsetQuarter * m_intcMonthsPerQuarter))
      Next

    End Sub

End Module
#End Region
