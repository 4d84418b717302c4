Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

''' <summary>
''' One LogDncFiles record placed on the chart. Its category follows the action: an upload,
''' a download queued for drip feed, a download ended in memory, or a download not known to have
''' completed. The "Other" categories are given by Cht7DayDataPointFileTransfers when a transfer
''' repeats.
''' </summary>
Public Class DncFileTransferDataPoint
  Inherits ChtDataPoint

  ''' <summary>
  ''' The values are the category numbers of the file transfer chart.
  ''' </summary>
  Public Enum ESeriesCategory
    DownloadThisDripfeed
    DownloadThisMemory
    DownloadThisUnknown
    DownloadOtherDripfeed
    DownloadOtherMemory
    DownloadOtherUnknown
    UploadThis
    UploadOther
  End Enum

  Private Sub New(ByVal r As DncFileHistoryRecord, ByVal oShift As MEvShift)
    MyBase.New(r, oShift)
  End Sub
  Private Sub New(ByVal r As DncFileHistoryRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
    MyBase.New(r, oShift, c)
  End Sub

  ''' <summary>
  ''' Returns Nothing when r is Nothing.
  ''' </summary>
  Public Shared Function CreateUncategorized(ByVal r As DncFileHistoryRecord, ByVal oShift As MEvShift) As DncFileTransferDataPoint
    If r Is Nothing Then Return Nothing
    Return New DncFileTransferDataPoint(r, oShift)
  End Function
  Protected Overrides Function CreateCategorized(ByVal c As Cht7DayDataCategory) As ChtDataPoint
    Return New DncFileTransferDataPoint(Me.HistoryRecord, Me.Shift, c)
  End Function

  Public ReadOnly Property HistoryRecord As DncFileHistoryRecord
    Get
      Return TryCast(DataRecord, DncFileHistoryRecord)
    End Get
  End Property

  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories) As Cht7DayDataCategory
    Select Case HistoryRecord.ActionId
      Case DncFileHistoryRecord.EActionId.DownloadEndSuccessful
        Return GetCategory(categories, ESeriesCategory.DownloadThisMemory)
      Case DncFileHistoryRecord.EActionId.DownloadEndNotCompleted, DncFileHistoryRecord.EActionId.DownloadStartReceiving, DncFileHistoryRecord.EActionId.SelectProgramFile
        Return GetCategory(categories, ESeriesCategory.DownloadThisUnknown)
      Case DncFileHistoryRecord.EActionId.QueueAlreadyQueued, DncFileHistoryRecord.EActionId.QueueBusy, DncFileHistoryRecord.EActionId.QueueExceedMd5, _
           DncFileHistoryRecord.EActionId.QueueExceedMemory, DncFileHistoryRecord.EActionId.QueueExceedSpace, DncFileHistoryRecord.EActionId.QueueNotInDrip, _
           DncFileHistoryRecord.EActionId.QueueOther, DncFileHistoryRecord.EActionId.QueueSuccessful
        Return GetCategory(categories, ESeriesCategory.DownloadThisDripfeed)
      Case Else
        Return GetCategory(categories, ESeriesCategory.UploadThis)
    End Select
  End Function
  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories, ByVal dpReference As ChtDataPoint) As Cht7DayDataCategory
    If dpReference IsNot Nothing AndAlso dpReference.Category IsNot Nothing Then
      Dim c As Cht7DayDataCategory = categories.FindMatch(dpReference.Category)
      If c IsNot Nothing Then Return c
    End If
    Return GetCategory(categories)
  End Function
  ''' <summary>
  ''' The category whose number is enmCategory, or Nothing.
  ''' </summary>
  Public Overloads Function GetCategory(ByVal categories As Cht7DayDataCategories, ByVal enmCategory As ESeriesCategory) As Cht7DayDataCategory
    For Each c As Cht7DayDataCategory In categories
      If c.Number = enmCategory Then Return c
    Next c
    Return Nothing
  End Function

  Public Overrides ReadOnly Property TransferSucceeded As Boolean
    Get
      Select Case HistoryRecord.ActionId
        Case DncFileHistoryRecord.EActionId.DownloadEndSuccessful, DncFileHistoryRecord.EActionId.UploadEndSuccessful
          Return True
      End Select
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Downloads not completed, and uploads cancelled or ended out of range.
  ''' </summary>
  Public Overrides ReadOnly Property TransferFailed As Boolean
    Get
      Select Case HistoryRecord.ActionId
        Case DncFileHistoryRecord.EActionId.DownloadEndNotCompleted, DncFileHistoryRecord.EActionId.UploadCancelSentAppAbnormal, _
             DncFileHistoryRecord.EActionId.UploadCancelSentAppNormal, DncFileHistoryRecord.EActionId.UploadCancelSentReadyStateChange, _
             DncFileHistoryRecord.EActionId.UploadCancelledReadyStateChange, DncFileHistoryRecord.EActionId.UploadCancelledSignaled, _
             DncFileHistoryRecord.EActionId.UploadEndDurationExceeded, DncFileHistoryRecord.EActionId.UploadEndDurationOutOfRange, _
             DncFileHistoryRecord.EActionId.UploadEndSignaledOutOfRange
          Return True
      End Select
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property IsConsolidated As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides Function TryConsolidate(ByVal dp As ChtDataPoint) As Boolean
    Return False
  End Function

  Public Overrides ReadOnly Property ConsolidatedPoints As ReadOnlyCollection(Of ChtDataPoint)
    Get
      Return New List(Of ChtDataPoint)().AsReadOnly
    End Get
  End Property

  Public Overrides Function MakeFormatContext() As ChtDataRecord.FormatContext
    Return ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.Singleton)
  End Function
End Class

''' <summary>
''' Holds the records of the file transfer chart for one window. The records are grouped into
''' transfers by FileTransferId, and each day shows its transfers from start to end with empty
''' space between them.
''' </summary>
Public Class DncFileTransferDataPoints
  Inherits MEvDataPoints

  ''' <summary>
  ''' More transfers than this in one day (or hour of the 1-day view) are too many to chart.
  ''' </summary>
  Private Const m_intcMostTransfersPerDay As Integer = 400

  Private _Items As New List(Of DncFileTransferDataPoint)

  Private Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal shift As MEvShift, ByVal styleId As MEvDataPoints.StyleId)
    MyBase.New(startDate, endDate, shift, styleId)
  End Sub

  ''' <summary>
  ''' The window of MEvSessionDataPoints.Create: seven days, or for OneDay the day of the filter's
  ''' start. The categories are the ESeriesCategory values and, numbered after them, the empty
  ''' space with no transfer.
  ''' </summary>
  Public Shared Function Create(ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As DateTime) As DncFileTransferDataPoints
    Dim f As ChartFilter = Utility.Parameters.Filter
    Dim dtmStartDate As DateTime
    Dim dtmEndDate As DateTime
    Dim m As DncFileTransferDataPoints

    GetWindow(styleId, dtmUpdateTime, dtmStartDate, dtmEndDate)
    m = New DncFileTransferDataPoints(dtmStartDate, dtmEndDate, f.GetShift, styleId)
    m.Categories = New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.EmptySpace)
    For Each enmCategory As DncFileTransferDataPoint.ESeriesCategory In [Enum].GetValues(GetType(DncFileTransferDataPoint.ESeriesCategory))
      m.Categories.AddCategoryOther(enmCategory, Regex.Replace(enmCategory.ToString, "(?<=[a-z])(?=[A-Z])", " "), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows)
    Next enmCategory
    m.Categories.AddCategoryOther(m.Categories.HighestNumber + 1, "No Transfer", Cht7DayDataCategory.EStandardMissingValueRule.IsStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow)

    m.PublishEffectiveDates(dtmUpdateTime)
    Return m
  End Function

  Public Sub Add(ByVal p As DncFileTransferDataPoint)
    _Items.Add(p)
  End Sub

  ''' <summary>
  ''' One transfer of the chart: its time span, category and records.
  ''' </summary>
  Private Structure TransferSpan
    Public BeginTime As DateTime
    Public EndTime As DateTime
    Public Category As Cht7DayDataCategory
    Public Points As ChtDataPoints
  End Structure

  ''' <summary>
  ''' Groups the records into transfers (records without a transfer id are left out) and draws
  ''' each transfer that has a start from its start to its end, or to dtmUpdateTime while it
  ''' runs. A transfer overlapping the one before it is drawn from that one's end. Returns Nothing
  ''' when a day holds more than 400 transfers.
  ''' </summary>
  Public Function Make7DayDataPointsSet(ByVal dtmUpdateTime As DateTime) As Cht7DayDataPointsSet
    Dim r As Cht7DayDataPointsSet = Cht7DayDataPointsSet.Create(ChtByDaysDataPoint.EDataClass.FileTransfer, MyBase.StartDate, MyBase.EndDate, MyBase.Shift, MyBase.Categories, MyBase.Style)
    Dim oSet As Cht7DayDataPointFileTransfersSet = Cht7DayDataPointFileTransfersSet.Create
    Dim lstTransfers As New List(Of Cht7DayDataPointFileTransfers)
    Dim lstSpans As New List(Of TransferSpan)
    Dim intMostPoints As Integer = 0

    If r Is Nothing Then Return Nothing
    For Each p As DncFileTransferDataPoint In _Items
      If p.HistoryRecord.FileTransferId.Length > 0 Then
        Dim ft As Cht7DayDataPointFileTransfers = oSet.GetFileTransfers(p, MyBase.Categories)
        If Not lstTransfers.Contains(ft) Then lstTransfers.Add(ft)
        ft.Add(p)
      End If
    Next p
    For Each ft As Cht7DayDataPointFileTransfers In lstTransfers
      If ft.HasStartTime Then
        Dim s As TransferSpan
        s.BeginTime = ft.StartTime
        If ft.HasEndTime Then s.EndTime = ft.EndTime Else s.EndTime = dtmUpdateTime
        s.Category = ft.Category
        If s.Category Is Nothing Then s.Category = ft.DataPoints.First.DataPoint.GetCategory(MyBase.Categories)
        s.Points = New ChtDataPoints
        For Each fdp As Cht7DayDataPointFileTransfer In ft.DataPoints
          s.Points.Add(fdp.DataPoint)
        Next fdp
        lstSpans.Add(s)
      End If
    Next ft
    lstSpans.Sort(Function(a As TransferSpan, b As TransferSpan) a.BeginTime.CompareTo(b.BeginTime))

    For Each bdps As ChtByDaysDataPoints In r.DataPointsSet
      Dim dp7DDP As Cht7DayDataPoints = TryCast(bdps, Cht7DayDataPoints)
      If dp7DDP Is Nothing Then Continue For
      Dim dtmCursor As DateTime = dp7DDP.BeginTime
      Dim intTransfers As Integer = 0
      For Each s As TransferSpan In lstSpans
        If s.BeginTime < dp7DDP.EndTime AndAlso dtmCursor < s.EndTime Then
          intTransfers += 1
          If m_intcMostTransfersPerDay < intTransfers Then Return Nothing
          If dtmCursor < s.BeginTime Then
            AddPiece(dp7DDP, dtmUpdateTime, dtmCursor, s.BeginTime, MyBase.Categories.StandardMissingValue, Nothing)
            dtmCursor = s.BeginTime
          End If
          Dim dtmEnd As DateTime = s.EndTime
          If dp7DDP.EndTime < dtmEnd Then dtmEnd = dp7DDP.EndTime
          AddPiece(dp7DDP, dtmUpdateTime, dtmCursor, dtmEnd, s.Category, s.Points)
          dtmCursor = dtmEnd
        End If
      Next s
      If dtmCursor < dp7DDP.EndTime Then AddPiece(dp7DDP, dtmUpdateTime, dtmCursor, dp7DDP.EndTime, MyBase.Categories.StandardMissingValue, Nothing)
      If intMostPoints < dp7DDP.Points.Count Then intMostPoints = dp7DDP.Points.Count
    Next bdps

    For Each bdps As ChtByDaysDataPoints In r.DataPointsSet
      Dim dp7DDP As Cht7DayDataPoints = TryCast(bdps, Cht7DayDataPoints)
      If dp7DDP Is Nothing Then Continue For
      Do Until intMostPoints <= dp7DDP.Points.Count
        dp7DDP.AddEmpty()
      Loop
    Next bdps
    Return r
  End Function

  Private Sub AddPiece(ByVal dp7DDP As Cht7DayDataPoints, ByVal dtmUpdateTime As DateTime, ByVal dtmBegin As DateTime, ByVal dtmEnd As DateTime, ByVal oCategory As Cht7DayDataCategory, ByVal bdps As ChtDataPoints)
    Dim t As Cht7DayDataCategory.Times
    t.Init(dtmBegin, dtmEnd, MyBase.Style)
    dp7DDP.Add(dtmUpdateTime, t.DisplayedStartTime, t.EndTime, t.DisplayedDuration, oCategory, bdps)
  End Sub

End Class
