' Models one bar of a by-days chart: a time span with a display category, displayed and actual
' start and duration, and the base chart points it was built from. Bars come from Create, which
' returns Nothing when no category is set, or from Empty. Setting the base points links the bar
' into each point's MyByDaysDataPoints list, so bars and points refer to each other. Tooltip
' descriptions and value text are built from those points. The elapsed-time type and the typed
' time segments of the bar come from scanning the same points' utilization roles and session
' spans.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Text
Imports System.Collections.ObjectModel

Imports System.Windows.Forms.DataVisualization.Charting


Public Class ChtByDaysDataPoint
    ''' <summary>
    ''' The constructor assigns this; IsValid tests it, and Create drops any bar whose category is
    ''' Nothing.
    ''' </summary>
    Private m_Category As Cht7DayDataCategory = Nothing 'MUST ALWAYS BE 'SET'.
    Private m_tsDuration As TimeSpan
  ''' <summary>
  ''' Starts as a fresh collection, so on the first assignment the BaseDataPoints setter never meets
  ''' Nothing when it unlinks the old points.
  ''' </summary>
  Private m_BaseDataPoints As New ChtDataPoints()
    Private m_enmDataClass As EDataClass = EDataClass.MachineEvent

    ''' <summary>
    ''' The chart control's point that draws this bar. Code outside the constructor sets it.
    ''' </summary>
    Private m_ChartingDataPoint As DataPoint = Nothing

    ''' <summary>
    ''' Start and end are the displayed bounds. ToDpDescription compares EndTime with UpdateTime to
    ''' decide whether to print an end.
    ''' </summary>
    Private m_dtmStartTime, m_dtmEndTime, m_dtmUpdateTime As Date '"Update Time" is 'end time' of "in-progress" session.

#Region " Dates and Times "
    ''' <summary>
    ''' The actual values can differ from the displayed ones. When DisplayedStartTime is earlier
    ''' than ActualStartTime, ToDpDescription shows the actual start and duration instead.
    ''' </summary>
    Private _actualStartTime As Date = #12:00:00 AM#

    Public Property ActualStartTime As Date
        Get
            Return _actualStartTime
        End Get
        Private Set(value As Date)
            _actualStartTime = value
        End Set
    End Property

    Private _actualDuration As TimeSpan = TimeSpan.Zero

    Public Property ActualDuration As TimeSpan
        Get
            Return _actualDuration
        End Get
        Private Set(value As TimeSpan)
            _actualDuration = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Blocks construction without arguments; callers use Create or Empty.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Assigns through the private setters. BaseDataPoints comes last, and that step links the new
    ''' bar into each base point; Nothing for bdps becomes an empty collection.
    ''' </summary>
    Private Sub New(enmDataClass As EDataClass, _
                    dtmUpdateTime As Date, _
                    dtmStartTime As Date, _
                    dtmEndTime As Date, _
                    tsDuration As TimeSpan, _
                    oCategory As Cht7DayDataCategory, _
                    dtmActualStartTime As Date, _
                    tsActualDuration As TimeSpan, _
                    bdps As ChtDataPoints)

        Me.DataClass = enmDataClass
        Me.UpdateTime = dtmUpdateTime 'Saved separately for validation.
        Me.DisplayedStartTime = dtmStartTime 'Update time - begin.
        Me.EndTime = dtmEndTime 'Maybe modified later.
        Me.DisplayedDuration = tsDuration
        Me.Category = oCategory
        Me.ActualStartTime = dtmActualStartTime
        Me.ActualDuration = tsActualDuration
        Me.BaseDataPoints = bdps
    End Sub

    ''' <summary>
    ''' Returns the bar only when IsValid holds, that is when oCategory is not Nothing, and
    ''' otherwise returns Nothing. The constructor has already linked the bar into each base point's
    ''' MyByDaysDataPoints before this check runs.
    ''' </summary>
    Public Shared Function Create(enmDataClass As EDataClass, _
                                  dtmUpdateTime As Date, _
                                  dtmStartTime As Date, _
                                  dtmEndTime As Date, _
                                  tsDuration As TimeSpan, _
                                  oCategory As Cht7DayDataCategory, _
                                  actualStartTime As Date, _
                                  actualDuration As TimeSpan, _
                                  bdps As ChtDataPoints) As ChtByDaysDataPoint
        Dim dp As New ChtByDaysDataPoint(enmDataClass, _
                                         dtmUpdateTime, _
                                         dtmStartTime, _
                                         dtmEndTime, _
                                         tsDuration, _
                                         oCategory, _
                                         actualStartTime, _
                                         actualDuration, _
                                         bdps)
        If dp IsNot Nothing AndAlso dp.IsValid Then Return dp 'SUCCESSFUL CREATION of bar.
        Return Nothing
    End Function

    Public Property ChartingDataPoint As DataPoint
        Get
            Return m_ChartingDataPoint
        End Get
        Set(value As DataPoint)
            ' Replacing an existing point only writes a debug message; the old point is dropped
            ' without other handling.
            If m_ChartingDataPoint IsNot Nothing Then
                Debug.Print("Replacing charting datapoint")
            End If

            m_ChartingDataPoint = value
        End Set
    End Property


    Public Property Category As Cht7DayDataCategory
        Get
            Return m_Category
        End Get
        Private Set(value As Cht7DayDataCategory)
            m_Category = value
        End Set
    End Property


    ''' <summary>
    ''' Start time.
    ''' </summary>
    Public Property DisplayedStartTime As Date
        Get
            Return m_dtmStartTime
        End Get
        Private Set(value As Date)
            m_dtmStartTime = value
        End Set
    End Property

    ''' <summary>
    ''' End time, if available.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EndTime As Date
        Get
            Return m_dtmEndTime
        End Get
        Private Set(value As Date)
            m_dtmEndTime = value
        End Set
    End Property




    Public Property DisplayedDuration As TimeSpan
        Get
            Return m_tsDuration
        End Get
        Private Set(value As TimeSpan)
            m_tsDuration = value
        End Set
    End Property


    ''' <summary>
    ''' Depends only on the category, not on times or base points.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return (Category IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Builds a placeholder with zero times and durations, the empty category and no base points.
    ''' It calls the constructor directly, so unlike Create it is not filtered through IsValid.
    ''' </summary>
    Public Shared Function Empty(enmDataClass As EDataClass) As ChtByDaysDataPoint
        Return New ChtByDaysDataPoint(enmDataClass, _
                                      TimeSerial(0, 0, 0), _
                                      TimeSerial(0, 0, 0), _
                                      TimeSerial(0, 0, 0), _
                                      TimeSpan.Zero, _
                                      Cht7DayDataCategory.Empty, _
                                      TimeSerial(0, 0, 0), _
                                      TimeSpan.Zero, _
                                      Nothing)
    End Function

   
  ''' <summary>
  ''' Keeps the links two-way: each ChtDataPoint's MyByDaysDataPoints lists the bars that use it,
  ''' and the setter keeps that in step on every assignment.
  ''' </summary>
  Public Property BaseDataPoints As ChtDataPoints
    Get
      Return m_BaseDataPoints
    End Get
    Private Set(value As ChtDataPoints)
      'Unassign.
      If m_BaseDataPoints IsNot Nothing Then
        ' Unlinks this bar from every point of the old collection before the collection is
        ' replaced.
        For Each bdp As ChtDataPoint In m_BaseDataPoints.Points
          If bdp.MyByDaysDataPoints.Contains(Me) Then
            bdp.MyByDaysDataPoints.Remove(Me)
          End If
        Next
      End If

      If value Is Nothing Then
        ' Nothing becomes an empty collection, so ToDpDescription, ToDpValues and the summary
        ' methods can read Points directly.
        m_BaseDataPoints = New ChtDataPoints()
      Else
        m_BaseDataPoints = value
      End If

      'Assign.
      If m_BaseDataPoints IsNot Nothing Then
        For Each bdp As ChtDataPoint In m_BaseDataPoints.Points
          ' The Contains test keeps a point from listing the same bar twice.
          If Not bdp.MyByDaysDataPoints.Contains(Me) Then
            bdp.MyByDaysDataPoints.Add(Me)
          End If
        Next
      End If
    End Set
  End Property

#Region "To Description String"
    ''' <summary>
    ''' Builds the tooltip header. A file-transfer bar names its category and the first record's
    ''' file and version. A machine-event bar adds session-item details for two session categories
    ''' and then the overall elapsed-time type. Start, end, duration and record counts follow for
    ''' both classes.
    ''' </summary>
    Public Function ToDpDescription() As String
        Dim sb As New StringBuilder()

        Dim categoryBase As Cht7DayDataCategory = Me.Category

        If Me.DataClass = EDataClass.FileTransfer Then

            sb.AppendLine(String.Format("DNC File Transfer: {0}", categoryBase.Name))
            If BaseDataPoints.Points.Count > 0 Then
                ' Only the first base point supplies file name and version; if it is not a
                ' file-transfer point, TryCast gives Nothing and these lines are left out.
                Dim ftdp As DncFileTransferDataPoint = TryCast(BaseDataPoints.Points.First, DncFileTransferDataPoint)
                If ftdp IsNot Nothing Then
                    sb.AppendLine(String.Format("DNC File: {0}", ftdp.HistoryRecord.DncFileName))
                    sb.AppendLine(String.Format("Version: {0}", ftdp.HistoryRecord.DncFileVersion))
                End If
            End If
        Else

            If categoryBase.CategoryType = Cht7DayDataCategory.ECategoryType.Session Then
                Select Case categoryBase.SessionSeriesCategoryId
                    Case MEvDataPoints.ESeriesCategory.FeedrateOverrideLevels
                        Dim mdi As MEvDataItem = categoryBase.SessionDataItem
                        If mdi IsNot Nothing Then
                            sb.AppendFormat("Data Item: {0}", mdi.ItemName)
                            sb.AppendFormat(ControlChars.NewLine + "Item Type: {0}", mdi.Properties.ValueTypeName)
                            sb.AppendLine()
                        End If
                    Case MEvDataPoints.ESeriesCategory.SpindleOverrideLevels
                        sb.AppendFormat(categoryBase.Name)
                End Select
            End If

            ' The type is computed from all base points by GetOverallSummaryElapsedTimeType.
            sb.AppendFormat(ControlChars.NewLine + "Type: {0}", ChtMachineDaySummaryTimes.GetSummaryElapsedTimeTypeName(Me.GetOverallSummaryElapsedTimeType))

        End If
        

        ' When the displayed start is earlier than the actual start, the actual start is shown.
        ' Example: displayed 08:00 and actual 08:20 print Started 08:20. The duration below
        ' follows the same test.
        If Me.DisplayedStartTime < Me.ActualStartTime Then
            sb.AppendFormat(ControlChars.NewLine + "Started: {0}", Me.ActualStartTime)
        Else
            sb.AppendFormat(ControlChars.NewLine + "Started: {0}", Me.DisplayedStartTime)
        End If

        ' An end is printed only when EndTime is before UpdateTime; a bar whose EndTime reaches
        ' UpdateTime shows no end.
        If Me.EndTime < Me.UpdateTime Then
            sb.AppendFormat(ControlChars.NewLine + "Ended: {0}", Me.EndTime)
        End If

        If DisplayedStartTime < ActualStartTime Then
            sb.AppendFormat(ControlChars.NewLine + "Duration: {0}", ActualDuration)
        Else
            sb.AppendFormat(ControlChars.NewLine + "Duration: {0}", DisplayedDuration)
        End If

        ' Each count line appears only when its count is above zero.
        If BaseDataPoints.Points.Count > 0 Then
            sb.AppendFormat(ControlChars.NewLine + "Data Records: {0}", BaseDataPoints.Points.Count)
        End If

        If BaseDataPoints.SuccessfulTransfers.Count > 0 Then
            sb.AppendFormat(ControlChars.NewLine + "Successful Transfers: {0}", BaseDataPoints.SuccessfulTransfers.Count)
        End If

        If BaseDataPoints.FailedTransfers.Count > 0 Then
            sb.AppendFormat(ControlChars.NewLine + "Failed Transfers: {0}", BaseDataPoints.FailedTransfers.Count)
        End If

        Return sb.ToString()
    End Function
#End Region

#Region " Values To String "
    ''' <summary>
    ''' Lists every base point as a numbered record, each followed by a '-----' line. File-transfer
    ''' records show the action and transfer times from the history record. Other records go through
    ''' AppendDpValues: once for a plain point, or once for the consolidated point and once for each
    ''' point merged into it.
    ''' </summary>
    Public Function ToDpValues() As String
        Dim sb As New System.Text.StringBuilder()

        Dim recordNumber As Integer = 0

        For Each bdp As ChtDataPoint In Me.BaseDataPoints.Points
            ' The separating newline comes before every record except the first.
            If recordNumber > 0 Then sb.Append(ControlChars.NewLine)

            recordNumber += 1

            ' One format context per base point is shared by that point and all of its
            ' consolidated parts.
            Dim context As ChtDataRecord.FormatContext = bdp.MakeFormatContext

            Select Case Me.DataClass
                Case EDataClass.FileTransfer
                    Dim ftdp As DncFileTransferDataPoint = TryCast(bdp, DncFileTransferDataPoint)
                    Dim hr As DncFileHistoryRecord = ftdp.HistoryRecord
                    sb.AppendFormat("Record # {0}: {1}", recordNumber, hr.ActionName)
                    ' Start, end and duration print only when a transfer start exists and differs
                    ' from the timestamp. Example: start 10:00 and stamp 10:05 give Duration
                    ' 00:05:00. Otherwise only the timestamp is shown.
                    If hr.HasFileTransferStartTime AndAlso _
                        hr.FileTransferStartTime <> hr.DateTimeStamp Then
                        sb.AppendFormat(ControlChars.NewLine + "Started: {0}" + _
                                        ControlChars.NewLine + "Ended: {1}" + _
                                        ControlChars.NewLine + "Duration: {2}", _
                                        hr.FileTransferStartTime, hr.DateTimeStamp, _
                                        hr.DateTimeStamp.Subtract(hr.FileTransferStartTime).ToString)
                    Else
                        sb.AppendFormat(ControlChars.NewLine + "Time: {0}", hr.DateTimeStamp)
                    End If
                Case Else

                    ' The top point's category also labels every consolidated part.
                    Dim categoryDetail As Cht7DayDataCategory = bdp.Category

                    If bdp.IsConsolidated Then
                        ' The count adds one for the consolidated point itself, so a point with
                        ' two merged parts shows count = 3.
                        sb.AppendFormat("Consolidated Record # {0}, count = {1}" + ControlChars.NewLine, recordNumber, bdp.ConsolidatedPoints.Count + 1)

                        AppendDpValues(sb, bdp, categoryDetail, context)

                        For Each cp As ChtDataPoint In bdp.ConsolidatedPoints
                            AppendDpValues(sb, cp, categoryDetail, context)
                        Next
                    Else
                        sb.AppendFormat("Record # {0}" + ControlChars.NewLine, recordNumber)
                        AppendDpValues(sb, bdp, categoryDetail, context)
                    End If
            End Select

            sb.AppendFormat(ControlChars.NewLine + "-----")
        Next bdp

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Appends one record's text and returns the builder's whole text, which ToDpValues does not
    ''' use. For the Idle session category, a record stamped after ActualStartTime counts as
    ''' completed and runs from its idle start to its elapsed start, or to its stamp when there is
    ''' none. In every other case, a record with elapsed time is completed and runs from elapsed
    ''' start to stamp. An incomplete record runs from its stamp to now.
    ''' </summary>
    Private Function AppendDpValues(sb As StringBuilder, bdp As ChtDataPoint, categoryBaseDP As Cht7DayDataCategory, context As ChtDataRecord.FormatContext) As String
        Dim dr As ChtDataRecord = bdp.DataRecord
        Dim mdr As MEvDataRecord = TryCast(dr, MEvDataRecord)
        Dim blnCompleted As Boolean
        Dim dtmStart, dtmEnd As Date
        Dim sdp As MEvSessionDataPoint

        ' Records that are not machine-event records add nothing.
        If dr IsNot Nothing Then
            If mdr IsNot Nothing Then
                blnCompleted = False
                ' Defaults only; every branch below sets both start and end again.
                dtmStart = Now()
                dtmEnd = Now()

                If categoryBaseDP.CategoryType = Cht7DayDataCategory.ECategoryType.Session Then
                    Select Case categoryBaseDP.SessionSeriesCategoryId
                        Case MEvDataPoints.ESeriesCategory.Idle
                            ' Example: ActualStartTime 08:00 and a record stamped 08:30 count as
                            ' completed; a record stamped 07:50 is still current and runs from
                            ' 07:50 to now.
                            blnCompleted = (Me.ActualStartTime < mdr.DateTimeStamp)
                            If blnCompleted Then
                                dtmStart = mdr.IdleTime.StartTime
                                If mdr.ElapsedTime.Exists Then
                                    dtmEnd = mdr.ElapsedTime.StartTime
                                Else
                                    dtmEnd = mdr.DateTimeStamp
                                End If
                            Else
                                dtmStart = mdr.DateTimeStamp
                                dtmEnd = Now()
                            End If
                        Case Else
                            blnCompleted = mdr.ElapsedTime.Exists
                            If blnCompleted Then
                                dtmStart = mdr.ElapsedTime.StartTime
                                dtmEnd = mdr.DateTimeStamp
                            Else
                                dtmStart = mdr.DateTimeStamp
                                dtmEnd = Now()
                            End If
                    End Select
                Else
                    blnCompleted = mdr.ElapsedTime.Exists
                    If blnCompleted Then
                        dtmStart = mdr.ElapsedTime.StartTime
                        dtmEnd = mdr.DateTimeStamp
                    Else
                        dtmStart = mdr.DateTimeStamp
                        dtmEnd = Now()
                    End If
                End If

                sdp = TryCast(bdp, MEvSessionDataPoint)

                Dim indentTitle As String = "" 'as in TotalScrap datapoint, which has two components.
                Dim indentText As String = ""

                ' Only a consolidated-point context prefixes the record identifier and indents the
                ' lines; any other context leaves both indents empty.
                Select Case context.TypeId
                    Case ChtDataRecord.FormatContext.ContextTypeId.ConsolidatedPoint
                        If sdp IsNot Nothing Then
                            sb.Append(sdp.DataRecord.FormatForDisplay(ChtDataRecord.EFormat.Identifier, context))
                            ' Example: ProcessedCount 2 gives the title prefix "2." followed by a
                            ' tab.
                            indentTitle = CStr(context.ProcessedCount) + "."c + ControlChars.Tab
                            indentText = ControlChars.Tab
                        End If
                End Select

                If blnCompleted Then
                    sb.Append(ControlChars.NewLine + indentTitle + categoryBaseDP.ToString + " (completed)")
                Else
                    sb.Append(ControlChars.NewLine + indentTitle + categoryBaseDP.ToString + " (current status)")
                End If

                If sdp IsNot Nothing Then
                    ' The data item's name is shown only for CurrentStatus and NotScheduledForWork
                    ' sessions.
                    Select Case sdp.Category.SessionSeriesCategoryId
                        Case MEvDataPoints.ESeriesCategory.CurrentStatus, MEvDataPoints.ESeriesCategory.NotScheduledForWork
                            If sdp.DataItem IsNot Nothing Then
                                sb.AppendFormat(ControlChars.NewLine + "(" + sdp.DataItem.ItemName + ")")
                            End If
                    End Select
                End If

                sb.AppendFormat(ControlChars.NewLine + indentText + "Started: {0}", dtmStart)

                If blnCompleted Then
                    sb.AppendFormat(ControlChars.NewLine + indentText + "Ended: {0}", _
                                    dtmEnd)
                End If

                ' Duration is end minus start. For an incomplete record it is measured up to now,
                ' so each call gives a larger value.
                sb.AppendFormat(ControlChars.NewLine + indentText + "Duration: {0}", dtmEnd.Subtract(dtmStart))

                If sdp IsNot Nothing Then
                    ' Associated data is added only when the category's rule is Shows and the bar
                    ' has any base point. Category number 0 shows the most recent data; any other
                    ' number shows the current data.
                    If categoryBaseDP.ShowAssociatedDataRule = Cht7DayDataCategory.EShowAssociatedDataRule.Shows AndAlso Me.HasAssociatedData Then
                        sb.AppendLine()
                        If categoryBaseDP.Number = 0 Then ' = 0, only must show.
                            sb.Append(sdp.DataRecord.FormatForDisplay(ChtDataRecord.EFormat.MostRecentData, context))
                        Else
                            sb.Append(sdp.DataRecord.FormatForDisplay(ChtDataRecord.EFormat.CurrentData, context))
                        End If
                    End If
                End If
            End If
        End If

        Return (sb.ToString)
    End Function
#End Region

  ''' <summary>
  ''' False only when there are no base points; the setter never leaves the collection Nothing.
  ''' </summary>
  Public ReadOnly Property HasAssociatedData As Boolean
    Get
      If Me.BaseDataPoints IsNot Nothing Then
        Return (Me.BaseDataPoints.Points.Count > 0)
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' A non-bar object becomes Nothing through TryCast and so compares unequal.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing Then
      Return False
    Else
      Return Equals(TryCast(obj, ChtByDaysDataPoint))
    End If
  End Function

  ''' <summary>
  ''' Equality depends only on ActualStartTime. Two bars with different categories or durations that
  ''' start at the same instant are equal.
  ''' </summary>
  Public Overloads Function Equals(obj As ChtByDaysDataPoint) As Boolean
    If obj Is Nothing Then
      Return False
    Else
      Return (obj.ActualStartTime = Me.ActualStartTime)
    End If
  End Function

  ''' <summary>
  ''' Compared with EndTime in ToDpDescription to decide whether a bar has ended.
  ''' </summary>
  Public Property UpdateTime As Date
    Get
      Return m_dtmUpdateTime
    End Get
    Private Set(value As Date)
      m_dtmUpdateTime = value
    End Set
  End Property

  #Region " Data Class "
  ''' <summary>
  ''' Chooses the formatting branch in ToDpDescription and ToDpValues: machine-event sessions or
  ''' file transfers.
  ''' </summary>
  Public Enum EDataClass
    MachineEvent
    FileTransfer
  End Enum

  Public Property DataClass As EDataClass
    Get
      Return m_enmDataClass
    End Get
    Private Set(value As EDataClass)
      m_enmDataClass = value
    End Set
  End Property
#End Region

  #Region " Methods and Properties related to day summary text. "
  
    ''' <summary>
    ''' Stores the summary text. HasDaySummaryText reports whether one is stored, and
    ''' GetDaySummaryText reads from that stored object.
    ''' </summary>
    Public Sub SaveDaySummaryText(daySummaryText As ChtMachineDaySummaryText)
        Me.m_DaySummaryText = daySummaryText
  End Sub

  Private m_DaySummaryText As ChtMachineDaySummaryText = Nothing

  Public ReadOnly Property HasDaySummaryText As Boolean
    Get
            Return (m_DaySummaryText IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Needs a stored summary text, and renders its string builder on each read.
    ''' </summary>
    Public ReadOnly Property GetDaySummaryText As String
        Get
            Return m_DaySummaryText.SB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Splits ActualDuration into typed segments. Session spans take the overall type, and gaps
    ''' take the type of the non-consolidated records. Example: actual start 08:00, session
    ''' 08:30–09:00, part 09:15–10:00 gives other 0:30, overall 0:30, other 0:15, overall 0:45.
    ''' The parts of a session that lie before or after the bar are left out.
    ''' </summary>
    Public Function GetSummaryElapsedTimeSegments() As ChtMachineDataSummaryTimeSegments
        ' Any exception is shown in a message box, and the function then returns Nothing, so
        ' callers must expect a Nothing result.
        Try
            Dim timeSegments As New ChtMachineDataSummaryTimeSegments()
            Dim consolidatedPoint As ChtDataPoint = Nothing
            Dim otherPoints As List(Of ChtDataPoint) = Nothing
            ' The overall type from all base points labels every session span.
            Dim scheduledType As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType = GetOverallSummaryElapsedTimeType()

            ' With no consolidated point, the whole ActualDuration becomes one segment of the
            ' overall type.
            If Not SplitConsolidated(consolidatedPoint, otherPoints) Then
                'No consolidated point. Use overall type for entire summary time.
                timeSegments.Add(scheduledType, Me.ActualDuration)
                Return timeSegments
            End If

            ' The gap type comes only from the non-consolidated points.
            Dim otherType As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType = GetSummaryElapsedTimeType(otherPoints.AsReadOnly())

            Dim sdp As MEvSessionDataPoint = TryCast(consolidatedPoint, MEvSessionDataPoint)

            If sdp Is Nothing Then
                'No available session data. Use overall type for entire summary time.
                timeSegments.Add(scheduledType, Me.ActualDuration)
                Return timeSegments
            End If

            ' The cursor walks from the actual start toward the actual end, and each segment
            ' covers the span from the cursor to its new position.
            Dim dtmCursorTime As Date = Me.ActualStartTime
            Dim dtmActualEndTime As Date = dtmCursorTime.Add(Me.ActualDuration)

            Dim dtmSessionStart As Date = sdp.SessionStart
            Dim dtmHeadSessionEnd As Date = sdp.HeadSessionEnd
            ' A session that runs on past the end of the bar is cut there.
            If dtmActualEndTime < dtmHeadSessionEnd Then dtmHeadSessionEnd = dtmActualEndTime

            If dtmCursorTime < dtmSessionStart Then
                'Initial period. Use other (out of shift, not scheduled, idle) type.
                timeSegments.Add(otherType, dtmSessionStart.Subtract(dtmCursorTime))
                dtmCursorTime = dtmSessionStart
            End If

            'Head segment of session, from the start of the bar when the session began before it.
            timeSegments.Add(scheduledType, dtmHeadSessionEnd.Subtract(dtmCursorTime))
            ' From here on the cursor can pass the bar end, which stops later parts in the loop.
            dtmCursorTime = dtmHeadSessionEnd

            ' Parts are taken in collection order. Each one may add a gap segment and then its own
            ' session span, cut at the bar end.
            For Each cdp As ChtDataPoint In consolidatedPoint.ConsolidatedPoints
                Dim sdpc As MEvSessionDataPoint = TryCast(cdp, MEvSessionDataPoint)

                ' Parts that are not session points, or that come after the cursor has reached the
                ' bar end, add nothing.
                If sdpc IsNot Nothing AndAlso dtmCursorTime < dtmActualEndTime Then
                    If dtmCursorTime < sdpc.SessionStart Then
                        'gap prior to consolidated components.
                        timeSegments.Add(otherType, sdpc.SessionStart.Subtract(dtmCursorTime))
                        dtmCursorTime = sdpc.SessionStart
                    End If

                    ' Example: bar end 10:00 and a part running 09:15–10:30 give a 0:45 segment.
                    timeSegments.Add(scheduledType, If(sdpc.SessionEnd < dtmActualEndTime, sdpc.SessionEnd, dtmActualEndTime).Subtract(dtmCursorTime))

                    ' The cursor moves to the uncut session end, so a part reaching past the bar
                    ' end ends the walk.
                    dtmCursorTime = sdpc.SessionEnd

                End If
            Next cdp

            Return timeSegments

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True when any base point is consolidated and hands back the last such point found.
    ''' Every non-consolidated point goes into otherPoints, which is always a new list. When there
    ''' is no consolidated point, consolidatedPoint keeps its incoming value.
    ''' </summary>
    Private Function SplitConsolidated(ByRef consolidatedPoint As ChtDataPoint, ByRef otherPoints As List(Of ChtDataPoint)) As Boolean
        Dim success As Boolean = False
        otherPoints = New List(Of ChtDataPoint)()
        For Each bdp As ChtDataPoint In BaseDataPoints.Points
            If bdp.IsConsolidated Then
                consolidatedPoint = bdp
                success = True
            Else
                otherPoints.Add(bdp)
            End If
        Next bdp
        Return success
    End Function

    ''' <summary>
    ''' Uses all base points, consolidated or not.
    ''' </summary>
    Public Function GetOverallSummaryElapsedTimeType() As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType
        Return GetSummaryElapsedTimeType(Me.BaseDataPoints.Points)
    End Function

    ''' <summary>
    ''' The category decides first: OutOfShift and CurrentStatus series give OutOfShift, and
    ''' NotScheduledForWork gives NotScheduledForWork, without reading any points. Otherwise the
    ''' result starts at IdleOrNoData, and each machine-event record's role may replace it, but only
    ''' when the current value is one that role is allowed to override.
    ''' </summary>
    Private Function GetSummaryElapsedTimeType(points As ReadOnlyCollection(Of ChtDataPoint)) As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType
        Dim summaryElapsedTimeType As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData

        Select Case Me.Category.SessionSeriesCategoryId
            Case MEvDataPoints.ESeriesCategory.OutOfShift, MEvDataPoints.ESeriesCategory.CurrentStatus
                summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.OutOfShift
            Case MEvDataPoints.ESeriesCategory.NotScheduledForWork
                summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork
            Case Else
                ' Points whose record is not a machine-event record are skipped.
                For Each pt As ChtDataPoint In points
                    Dim mer As MEvDataRecord = TryCast(pt.DataRecord, MEvDataRecord)

                    If mer IsNot Nothing Then
                        Select Case mer.UtilizationRoleId
                            Case MEvConstants.EMEvUtilizationRoleId.Information
                                Select Case summaryElapsedTimeType
                                    Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData
                                        ' Information replaces only the idle starting value.
                                        summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.Information
                                End Select
                            Case MEvConstants.EMEvUtilizationRoleId.InterruptedProduction
                                Select Case summaryElapsedTimeType
                                    Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnknownBreak
                                        ' Interrupted production replaces not-scheduled, idle or
                                        ' unknown-break values, but not Information, PlannedBreak
                                        ' or Production.
                                        summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnplannedBreak
                                End Select
                            Case MEvConstants.EMEvUtilizationRoleId.PlannedDowntime
                                Select Case summaryElapsedTimeType
                                    Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.Information _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnknownBreak
                                        ' Planned downtime also replaces Information, but never
                                        ' UnplannedBreak or Production.
                                        summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.PlannedBreak
                                End Select
                            ' Production replaces only UnknownBreak (the same value as IdleOrNoData)
                            ' or NotScheduledForWork, so the order of records matters. Example:
                            ' [Production] ends as Production, while [Information, Production]
                            ' stays Information.
                            Case MEvConstants.EMEvUtilizationRoleId.Production
                                Select Case summaryElapsedTimeType
                                    Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnknownBreak _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork
                                        summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.Production
                                End Select
                            Case MEvConstants.EMEvUtilizationRoleId.NotScheduledForWork
                                Select Case summaryElapsedTimeType
                                    Case ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.OutOfShift _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.Information _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.UnknownBreak _
                                    , ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork
                                        ' A not-scheduled record replaces idle, Information or
                                        ' unknown-break values, and leaves PlannedBreak,
                                        ' UnplannedBreak and Production as they are.
                                        summaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.NotScheduledForWork
                                End Select
                        End Select
                    End If
                Next pt
        End Select

        Return summaryElapsedTimeType

    End Function
#End Region
End Class
