' Groups file-transfer history records into per-transfer trackers and builds the seven-day chart
' series they are plotted on. Cht7DayDataPointFileTransfersSet hands out one
' Cht7DayDataPointFileTransfers per transfer id. Each Add on that tracker stores a record once per
' serial position and then runs EvaluateNewDataPoint, which updates the start and end markers, the
' times, the count and the chart category from the record's action. Cht7DayDataPointsSet divides a
' date range into series according to the display mode and style, and creates one
' Cht7DayDataPoints bucket per series; entries are appended to these buckets through Add or
' AddEmpty.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

''' <summary>
''' Tracks every history record of one file transfer id and keeps a running summary of it: first and
''' current start, current end, queued record, completed-transfer count, start and end times, and
''' the category chosen for charting.
''' </summary>
Public Class Cht7DayDataPointFileTransfers
    Private Sub New()

    End Sub

    Private Sub New(id As String, categories As Cht7DayDataCategories)
        Me.Id = id
        Me.Categories = categories
    End Sub

    ''' <summary>
    ''' Factory is the only way to build an instance. It rejects an id that is empty or only white
    ''' space, and a missing category table, so every tracker has an id to match records against and
    ''' categories to classify them with.
    ''' </summary>
    Public Shared Function Create(id As String, categories As Cht7DayDataCategories) As Cht7DayDataPointFileTransfers
        If Not id.Trim.Length > 0 Then
            Throw New ArgumentException("id is invalid; cannot be white space or zero length")
        End If
        If categories Is Nothing Then
            Throw New ArgumentNullException("categories")
        End If

        Return New Cht7DayDataPointFileTransfers(id, categories)
    End Function

    Private _id As String = ""
    Public Property Id() As String
        Get
            Return _id
        End Get
        Private Set(ByVal value As String)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Category table passed to ToCategorized and GetCategory during evaluation; it is private and
    ''' is set only at creation.
    ''' </summary>
    Private _categories As Cht7DayDataCategories = Nothing
    Private Property Categories() As Cht7DayDataCategories
        Get
            Return _categories
        End Get
        Set(ByVal value As Cht7DayDataCategories)
            _categories = value
        End Set
    End Property

    ''' <summary>
    ''' Records kept in arrival order for DataPoints, which returns a read-only wrapper over this
    ''' list, so callers cannot add around the duplicate check.
    ''' </summary>
    Private MyList As New List(Of Cht7DayDataPointFileTransfer)
    Public ReadOnly Property DataPoints() As ReadOnlyCollection(Of Cht7DayDataPointFileTransfer)
        Get
            Return MyList.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Index by the record's serial position; a position already present is never stored or
    ''' evaluated a second time.
    ''' </summary>
    Private MyDictionary As New Dictionary(Of Integer, Cht7DayDataPointFileTransfer)

    ''' <summary>
    ''' Wraps a raw data point and forwards it to the other Add. It returns Nothing when the point
    ''' is missing, belongs to another transfer id (compared ignoring case), or cannot be wrapped.
    ''' </summary>
    Public Function Add(dp As DncFileTransferDataPoint) As Cht7DayDataPointFileTransfer
        If dp Is Nothing Then
            Return Nothing
        End If
        If Not dp.HistoryRecord.FileTransferId.Equals(Id, StringComparison.InvariantCultureIgnoreCase) Then
            Return Nothing
        End If

        Dim ft As Cht7DayDataPointFileTransfer
        ft = Cht7DayDataPointFileTransfer.Create(dp)
        If ft Is Nothing = False Then Return Add(ft) Else Return Nothing
    End Function

    ''' <summary>
    ''' Returns the stored entry for the record's serial position: the existing one on a duplicate
    ''' position, or the new one after it is stored and evaluated. Records from a different transfer
    ''' id give Nothing. Only a new record changes the summary, so feeding the same history twice
    ''' does not double TransferCount.
    ''' </summary>
    Public Function Add(ft As Cht7DayDataPointFileTransfer) As Cht7DayDataPointFileTransfer
        If ft Is Nothing Then Return Nothing
        If ft.DataPoint Is Nothing Then Return Nothing
        If Not ft.DataPoint.HistoryRecord.FileTransferId.Equals(Id, StringComparison.InvariantCultureIgnoreCase) Then
            Return Nothing
        End If

        Dim intSerialPosition As Integer = ft.DataPoint.HistoryRecord.SerialPosition

        If MyDictionary.Keys.Contains(intSerialPosition) Then
            Return MyDictionary.Item(intSerialPosition)
        End If

        MyDictionary.Add(intSerialPosition, ft)
        MyList.Add(ft)

        EvaluateNewDataPoint(ft)

        Return ft
    End Function

    Private _category As Cht7DayDataCategory = Nothing
    Public Property Category() As Cht7DayDataCategory
        Get
            Return _category
        End Get
        Private Set(ByVal value As Cht7DayDataCategory)
            _category = value
        End Set
    End Property

    ''' <summary>
    ''' Counts completed downloads and successful uploads only. The category rules compare it with 1
    ''' to detect a repeated transfer.
    ''' </summary>
    Private _transferCount As Integer = 0
    Public Property TransferCount() As Integer
        Get
            Return _transferCount
        End Get
        Private Set(ByVal value As Integer)
            _transferCount = value
        End Set
    End Property

    Private _firstTransferStart As Cht7DayDataPointFileTransfer = Nothing
    Public Property FirstTransferStart() As Cht7DayDataPointFileTransfer
        Get
            Return _firstTransferStart
        End Get
        Private Set(ByVal value As Cht7DayDataPointFileTransfer)
            _firstTransferStart = value
        End Set
    End Property

    Private _currentTransferStart As Cht7DayDataPointFileTransfer = Nothing
    Public Property CurrentTransferStart() As Cht7DayDataPointFileTransfer
        Get
            Return _currentTransferStart
        End Get
        Private Set(ByVal value As Cht7DayDataPointFileTransfer)
            _currentTransferStart = value
        End Set
    End Property

    Private _currentTransferEnd As Cht7DayDataPointFileTransfer = Nothing
    Public Property CurrentTransferEnd() As Cht7DayDataPointFileTransfer
        Get
            Return _currentTransferEnd
        End Get
        Private Set(ByVal value As Cht7DayDataPointFileTransfer)
            _currentTransferEnd = value
        End Set
    End Property

    Private _queuedTransfer As Cht7DayDataPointFileTransfer = Nothing
    Public Property QueuedTransfer() As Cht7DayDataPointFileTransfer
        Get
            Return _queuedTransfer
        End Get
        Private Set(ByVal value As Cht7DayDataPointFileTransfer)
            _queuedTransfer = value
        End Set
    End Property

    ''' <summary>
    ''' True once any start, download end or successful upload has been seen; queue and cancel
    ''' actions do not set FirstTransferStart.
    ''' </summary>
    Public ReadOnly Property HasStarted() As Boolean
        Get
            Return Not FirstTransferStart Is Nothing
        End Get
    End Property

    Private _hasStartTime As Boolean = False
    Public Property HasStartTime() As Boolean
        Get
            Return _hasStartTime
        End Get
        Private Set(ByVal value As Boolean)
            _hasStartTime = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this also raises HasStartTime, so EvaluateNewDataPoint fixes the start time once,
    ''' from the first event that records one, and never moves it.
    ''' </summary>
    Private _startTime As DateTime = DateTime.MinValue
    Public Property StartTime() As DateTime
        Get
            Return _startTime
        End Get
        Private Set(ByVal value As DateTime)
            _startTime = value
            HasStartTime = True
        End Set
    End Property


    Private _hasEndTime As Boolean = False
    Public Property HasEndTime() As Boolean
        Get
            Return _hasEndTime
        End Get
        Private Set(ByVal value As Boolean)
            _hasEndTime = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this also raises HasEndTime, including when it is reset to MinValue; clearing the
    ''' flag must therefore come after that reset.
    ''' </summary>
    Private _endTime As DateTime = DateTime.MinValue
    Public Property EndTime() As DateTime
        Get
            Return _endTime
        End Get
        Private Set(ByVal value As DateTime)
            _endTime = value
            HasEndTime = True
        End Set
    End Property


    ''' <summary>
    ''' Not read or written anywhere in this class; it is left for callers to set and read.
    ''' </summary>
    Private _completedReporting As Boolean = False
    Public Property CompletedReporting() As Boolean
        Get
            Return _completedReporting
        End Get
        Set(ByVal value As Boolean)
            _completedReporting = value
        End Set
    End Property

    ''' <summary>
    ''' Updates the summary according to the record's action. Completed downloads and successful
    ''' uploads close a transfer, count it and refine the category. Queue results only remember the
    ''' record. Receive-start and program selection open a new transfer. Cancelled or abnormal
    ''' upload ends only move the end marker. Any other action is ignored.
    ''' </summary>
    Private Sub EvaluateNewDataPoint(ft As Cht7DayDataPointFileTransfer)
        If ft Is Nothing Then
            Exit Sub
        End If
        If ft.DataPoint Is Nothing Then
            Exit Sub
        End If

        Select Case ft.DataPoint.HistoryRecord.ActionId
            Case DncFileHistoryRecord.EActionId.DownloadEndSuccessful, _
                DncFileHistoryRecord.EActionId.DownloadEndNotCompleted
                'Then the transfer involves this machine; categorize.
                If FirstTransferStart Is Nothing Then
                    FirstTransferStart = ft
                    CurrentTransferStart = ft
                End If
                CurrentTransferEnd = ft
                TransferCount += 1
                If Not HasStartTime Then
                    'The begin time may not be captured by the begin timestamp; 
                    'begin timestamp tends to occur several seconds later.
                    If ft.DataPoint.HistoryRecord.HasFileTransferStartTime Then
                        ' Otherwise the start is estimated three seconds before the end stamp.
                        ' Example: a stamp of 10:00:05 with no recorded start time gives a start
                        ' of 10:00:02.
                        StartTime = ft.DataPoint.HistoryRecord.FileTransferStartTime
                    Else
                        StartTime = ft.DataPoint.HistoryRecord.DateTimeStamp.Subtract(TimeSpan.FromSeconds(3))
                    End If
                End If
                EndTime = ft.DataPoint.HistoryRecord.DateTimeStamp
                If Category Is Nothing Then
                    ' First categorization: whatever ToCategorized gives for this record. If it
                    ' gives Nothing, Category stays empty and the next completed transfer tries
                    ' again.
                    Dim oCat As ChtDataPoint = ft.DataPoint.ToCategorized(Categories)
                    If Not oCat Is Nothing Then
                        Category = oCat.Category
                    End If
                Else
                    ' Maps the current category back to its series enum by parsing its Number as
                    ' text, so the reclassification below depends on category numbers matching
                    ' ESeriesCategory values.
                    Dim eCategory As DncFileTransferDataPoint.ESeriesCategory = CType([Enum].Parse(GetType(DncFileTransferDataPoint.ESeriesCategory), Category.Number.ToString), DncFileTransferDataPoint.ESeriesCategory)
                    ' Reclassification for a later download end. Other-dripfeed and other-memory
                    ' both become other-memory; this-memory becomes other-dripfeed. This-dripfeed
                    ' becomes other-dripfeed and this-unknown becomes this-dripfeed only from the
                    ' second counted transfer on. Example: after two completed downloads first
                    ' categorized as this-dripfeed, TransferCount is 2 and the category becomes
                    ' other-dripfeed. Other-unknown and any other value keep the current category.
                    Select Case eCategory
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadOtherDripfeed
                            Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.DownloadOtherMemory)
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadOtherMemory
                            Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.DownloadOtherMemory)
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadThisDripfeed
                            If TransferCount > 1 Then
                                Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.DownloadOtherDripfeed)
                            End If
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadThisMemory
                            Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.DownloadOtherDripfeed)
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadThisUnknown
                            If TransferCount > 1 Then
                                Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.DownloadThisDripfeed)
                            End If
                        Case DncFileTransferDataPoint.ESeriesCategory.DownloadOtherUnknown
                    End Select
                End If
            ' Successful upload: same bookkeeping as a completed download, with its own
            ' three-second start estimate.
            Case DncFileHistoryRecord.EActionId.UploadEndSuccessful
                If FirstTransferStart Is Nothing Then
                    FirstTransferStart = ft
                    CurrentTransferStart = ft
                End If
                CurrentTransferEnd = ft
                TransferCount += 1
                If Not HasStartTime Then
                    'The begin time may not be captured by the begin timestamp; 
                    'begin timestamp tends to occur several seconds later.
                    If ft.DataPoint.HistoryRecord.HasFileTransferStartTime Then
                        StartTime = ft.DataPoint.HistoryRecord.FileTransferStartTime
                    Else
                        StartTime = ft.DataPoint.HistoryRecord.DateTimeStamp.Subtract(TimeSpan.FromSeconds(3))
                    End If
                End If
                EndTime = ft.DataPoint.HistoryRecord.DateTimeStamp
                If Category Is Nothing Then
                    Dim oCat As ChtDataPoint = ft.DataPoint.ToCategorized(Categories)
                    If Not oCat Is Nothing Then
                        Category = oCat.Category
                    End If
                Else
                    Dim eCategory As DncFileTransferDataPoint.ESeriesCategory = CType([Enum].Parse(GetType(DncFileTransferDataPoint.ESeriesCategory), Category.Number.ToString), DncFileTransferDataPoint.ESeriesCategory)
                    ' Both upload categories are looked up again under the same enum value, which
                    ' refreshes Category from the table without changing its kind.
                    Select Case eCategory
                        Case DncFileTransferDataPoint.ESeriesCategory.UploadOther
                            Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.UploadOther)
                        Case DncFileTransferDataPoint.ESeriesCategory.UploadThis
                            Category = ft.DataPoint.GetCategory(Categories, DncFileTransferDataPoint.ESeriesCategory.UploadThis)
                    End Select

                End If
            ' Every queue outcome, successful or not, is only recorded as the latest queued
            ' record. It sets a category when none exists yet and does not touch the count,
            ' markers or times.
            Case DncFileHistoryRecord.EActionId.QueueAlreadyQueued, _
                    DncFileHistoryRecord.EActionId.QueueBusy, _
                    DncFileHistoryRecord.EActionId.QueueExceedMd5, _
                    DncFileHistoryRecord.EActionId.QueueExceedMemory, _
                    DncFileHistoryRecord.EActionId.QueueExceedSpace, _
                    DncFileHistoryRecord.EActionId.QueueNotInDrip, _
                    DncFileHistoryRecord.EActionId.QueueOther, _
                    DncFileHistoryRecord.EActionId.QueueSuccessful
                QueuedTransfer = ft
                If Category Is Nothing Then
                    Dim oCat As ChtDataPoint = ft.DataPoint.ToCategorized(Categories)
                    If Not oCat Is Nothing Then
                        Category = oCat.Category
                    End If
                End If
            ' A new transfer begins: the current start moves to this record, while the first start
            ' is kept if already set.
            Case DncFileHistoryRecord.EActionId.DownloadStartReceiving, _
                DncFileHistoryRecord.EActionId.SelectProgramFile
                'Then the transfer involves this machine; categorize.
                If FirstTransferStart Is Nothing Then FirstTransferStart = ft
                CurrentTransferStart = ft
                ' Clears the previous end so that an open transfer has no end until a closing
                ' record arrives.
                CurrentTransferEnd = Nothing
                If Not HasStartTime Then
                    If ft.DataPoint.HistoryRecord.HasFileTransferStartTime Then
                        StartTime = ft.DataPoint.HistoryRecord.FileTransferStartTime
                    Else
                        ' Unlike the end-based estimate above, the stamp itself is used here, with
                        ' no three-second offset.
                        StartTime = ft.DataPoint.HistoryRecord.DateTimeStamp
                    End If
                End If
                ' Must stay before the flag reset: the EndTime setter raises HasEndTime, and the
                ' next line lowers it again.
                EndTime = DateTime.MinValue
                HasEndTime = False
            ' Upload cancellations and abnormal ends mark where the transfer stopped but do not
            ' count as transfers and do not change the category.
            Case DncFileHistoryRecord.EActionId.UploadCancelSentAppAbnormal, _
            DncFileHistoryRecord.EActionId.UploadCancelSentAppNormal, _
            DncFileHistoryRecord.EActionId.UploadCancelSentReadyStateChange, _
            DncFileHistoryRecord.EActionId.UploadCancelledReadyStateChange, _
            DncFileHistoryRecord.EActionId.UploadCancelledSignaled, _
            DncFileHistoryRecord.EActionId.UploadEndDurationExceeded, _
            DncFileHistoryRecord.EActionId.UploadEndDurationOutOfRange, _
            DncFileHistoryRecord.EActionId.UploadEndSignaledNotCancelled, _
            DncFileHistoryRecord.EActionId.UploadEndSignaledOutOfRange
                CurrentTransferEnd = ft
                EndTime = ft.DataPoint.HistoryRecord.DateTimeStamp
        End Select
    End Sub

End Class

''' <summary>
''' Registry that yields one tracker per transfer id, so records of the same transfer build up on
''' the same instance.
''' </summary>
Public Class Cht7DayDataPointFileTransfersSet
    Private Sub New()
    End Sub

    Public Shared Function Create() As Cht7DayDataPointFileTransfersSet
        Return New Cht7DayDataPointFileTransfersSet
    End Function

    Private MyDictionary As New Dictionary(Of String, Cht7DayDataPointFileTransfers)
    ''' <summary>
    ''' Returns the tracker for the data point's transfer id and creates and registers it the first
    ''' time that id is seen. The categories argument is used only at creation; later calls for the
    ''' same id keep the table given the first time. A missing data point gives Nothing.
    ''' </summary>
    Public Function GetFileTransfers(dp As DncFileTransferDataPoint _
                , categories As Cht7DayDataCategories) _
                As Cht7DayDataPointFileTransfers
        If dp Is Nothing Then Return Nothing

        Dim strFileTransferId As String = dp.HistoryRecord.FileTransferId

        Dim oFiletransfers As Cht7DayDataPointFileTransfers = Nothing
        ' Dictionary lookup uses the default string comparer, so ids differing only in case get
        ' separate trackers here.
        If MyDictionary.Keys.Contains(strFileTransferId) Then
            oFiletransfers = MyDictionary.Item(strFileTransferId)
        Else
            oFiletransfers = Cht7DayDataPointFileTransfers.Create(strFileTransferId, categories)
            If Not oFiletransfers Is Nothing Then
                MyDictionary.Add(strFileTransferId, oFiletransfers)
            End If
        End If
        Return oFiletransfers
    End Function

End Class

''' <summary>
''' One chart bucket covering a single day segment, built on ChtByDaysDataPoints with this chart's
''' fixed display answers.
''' </summary>
Public Class Cht7DayDataPoints
    Inherits ChtByDaysDataPoints

    Private Sub New(enmDataClass As ChtByDaysDataPoint.EDataClass, intOffset As Integer _
            , dtmBegin As Date, dtmEnd As Date, oShift As MEvShift)
        MyBase.New(enmDataClass, intOffset, dtmBegin, dtmEnd, oShift)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the base class reports the bucket invalid for the given class, offset,
    ''' range and shift.
    ''' </summary>
    Public Shared Function Create(enmDataClass As ChtByDaysDataPoint.EDataClass _
            , intOffset As Integer, dtmBegin As Date, dtmEnd As Date _
            , oShift As MEvShift) As Cht7DayDataPoints
        Dim o7Day As New Cht7DayDataPoints(enmDataClass, intOffset, dtmBegin, dtmEnd, oShift)
        If o7Day.IsValid Then
            Return o7Day
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shortcut for entries whose actual start and duration equal the nominal ones.
    ''' </summary>
    Public Overloads Function Add(dtmUpdateTime As Date, dtmStartTime As Date _
            , dtmEndTime As Date, tsDuration As TimeSpan _
            , oCategory As Cht7DayDataCategory, bdps As ChtDataPoints) _
            As ChtByDaysDataPoint
        Return Add(dtmUpdateTime, dtmStartTime, dtmEndTime, tsDuration _
                   , oCategory, dtmStartTime, tsDuration, bdps)
    End Function

    ''' <summary>
    ''' Builds the entry through ChtByDaysDataPoint.Create and appends it. A failed creation and any
    ''' exception thrown by Append both give Nothing, so callers must test the result and not rely
    ''' on catching an exception.
    ''' </summary>
    Public Overloads Function Add(dtmUpdateTime As Date, dtmStartTime As Date _
            , dtmEndTime As Date, tsDuration As TimeSpan _
            , oCategory As Cht7DayDataCategory _
            , actualStartTime As Date _
            , actualDuration As TimeSpan _
            , bdps As ChtDataPoints) As ChtByDaysDataPoint
        Dim bedp As ChtByDaysDataPoint = ChtByDaysDataPoint.Create(DataClass _
                , dtmUpdateTime, dtmStartTime, dtmEndTime, tsDuration, oCategory _
                , actualStartTime, actualDuration, bdps)
        If bedp Is Nothing = False Then
            Try
                Return Append(bedp)
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends a placeholder entry of this bucket's data class; a failure gives Nothing in the same
    ''' way as Add.
    ''' </summary>
    Public Overloads Function AddEmpty() As ChtByDaysDataPoint
        Dim bedp As ChtByDaysDataPoint = ChtByDaysDataPoint.Empty(DataClass)
        If bedp Is Nothing = False Then
            Try
                Return Append(bedp)
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' True only for file-transfer buckets whose begin and end times are equal, meaning a single
    ''' instant rather than a time span.
    ''' </summary>
    Public ReadOnly Property IsPointData() As Boolean
        Get
            Select Case DataClass
                Case ChtByDaysDataPoint.EDataClass.FileTransfer
                    If BeginTime.Equals(EndTime) Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Bars are identified by the bucket's begin time, so each segment of the set needs a distinct
    ''' begin time.
    ''' </summary>
    Public Overrides ReadOnly Property BarIdentifier() As Object
        Get
            Return BeginTime()
        End Get
    End Property

    ''' <summary>
    ''' Overridden with no body, so list changes cause no extra processing in this class.
    ''' </summary>
    Protected Overrides Sub OnListChanged()

    End Sub

    Public Overrides ReadOnly Property HasExceptionPoints() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasNormalPoints() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsBarVisible() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Builds the list of buckets for one chart. The number of series and day segments depends on the
''' filter's display mode and the chart style, and the range is split into equal parts of a day.
''' </summary>
Public Class Cht7DayDataPointsSet
    Inherits ChtByDaysDataPointsSet

    Private Const m_intcAvailableRows As Integer = 65534
    Private Const m_intcMinutesPerHour As Integer = 60
    Private Const m_intcHoursPerDay As Integer = 24
    Private Const m_intcMinutesPerDay As Integer = 1440
    Private Const m_intcNumberOfDays As Integer = 7
    Private Const m_intcNumberOfMajorUnits As Integer = 8
    Private Const m_intcInvalidRow As Integer = -1
    Private Const m_intcAllocationBlockSize As Integer = 128

    ''' <summary>
    ''' Base construction runs first, then the shadowing DataClass and the series counts are set,
    ''' and the buckets are created last using them. Without the mode or style cases below,
    ''' NumberOfSeries stays 0 and one bucket spanning the whole range is created.
    ''' </summary>
    Private Sub New(enmDataClass As ChtByDaysDataPoint.EDataClass _
                , dtmStart As Date, dtmEnd As Date, shift As MEvShift _
                , oCategories As Cht7DayDataCategories, styleId As MEvDataPoints.StyleId)
        MyBase.New(oCategories, styleId, dtmStart, dtmEnd, shift)

        Me.DataClass = enmDataClass

        ' Special one-day mode overrides the style: 24 hourly segments and 24 series, one per
        ' hour. Daily detail sets one segment and leaves the series count at 0; the compressed
        ' style gives 7 daily series; the summary style gives 1.
        Select Case Utility.Parameters.Filter.DisplayMode
            Case ChartFilter.EDisplayMode.Special_1Day
                NumberOfDaySegments = m_intcHoursPerDay
                NumberOfSeries = NumberOfDaySegments
            Case Else
                Select Case styleId
                    Case MEvDataPoints.StyleId.DailyDetail
                        NumberOfDaySegments = 1
                    Case MEvDataPoints.StyleId.Compressed1Day
                        NumberOfDaySegments = 1
                        NumberOfSeries = m_intcNumberOfDays * NumberOfDaySegments
                    Case MEvDataPoints.StyleId.Summary7Day
                        NumberOfDaySegments = 1
                        NumberOfSeries = 1
                End Select
        End Select
        Dim intStartSerialDay As Integer
        Dim intStartSerialTime As Integer

        Dim dtmSegmentBegin As Date
        Dim dtmSegmentEnd As Date
        If NumberOfSeries > 1 Then
            'Then it starts with day 1 and breaks down by day
            For intTotalIndex As Integer = SeriesOffsetFirst To SeriesOffsetLast
                intStartSerialDay = intTotalIndex \ NumberOfDaySegments
                intStartSerialTime = intTotalIndex Mod NumberOfDaySegments 'Could be interval of minutes or hours or portion of day.
                dtmSegmentBegin = DateAdd("n", (m_intcMinutesPerDay * intStartSerialTime) \ NumberOfDaySegments, DateAdd("d", intStartSerialDay, dtmStart))
                dtmSegmentEnd = DateAdd("n", m_intcMinutesPerDay * (intStartSerialTime + 1) \ NumberOfDaySegments, DateAdd("d", intStartSerialDay, dtmStart))
                ' Buckets take the shift from the current filter rather than the shift argument,
                ' which is passed only to the base constructor.
                Me.DataPointsSet.Add(Cht7DayDataPoints.Create(DataClass, intTotalIndex, dtmSegmentBegin, dtmSegmentEnd, Utility.Parameters.Filter.GetShift))
            Next
        Else
            Me.DataPointsSet.Add(Cht7DayDataPoints.Create(DataClass, 0, dtmStart, dtmEnd, Utility.Parameters.Filter.GetShift))
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base factory. It gives Nothing when no category table is supplied, so every
    ''' built set has categories.
    ''' </summary>
    Public Shared Shadows Function Create(enmDataClass As ChtByDaysDataPoint.EDataClass _
                                        , dtmStart As Date, dtmEnd As Date _
        , shift As MEvShift, oCategories As Cht7DayDataCategories _
                    , styleId As MEvDataPoints.StyleId) As Cht7DayDataPointsSet

        If oCategories Is Nothing Then
            Return Nothing
        Else
            Return New Cht7DayDataPointsSet(enmDataClass, dtmStart, dtmEnd, shift, oCategories, styleId)
        End If
    End Function

    Private m_intNumberOfDaySegments As Integer
    ''' <summary>
    ''' Shadows the base member: code holding this object through a ChtByDaysDataPointsSet reference
    ''' reads the base value, not the one set here.
    ''' </summary>
    Public Shadows Property NumberOfDaySegments() As Integer
        Get
            Return m_intNumberOfDaySegments
        End Get
        Private Set(ByVal value As Integer)
            m_intNumberOfDaySegments = value
        End Set
    End Property

    Private m_intNumberOfSeries As Integer
    Public Shadows Property NumberOfSeries() As Integer
        Get
            Return m_intNumberOfSeries
        End Get
        Private Set(ByVal value As Integer)
            m_intNumberOfSeries = value
        End Set
    End Property

    Public Shadows ReadOnly Property SeriesOffsetFirst() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Index of the last series; when NumberOfSeries is 0 this is -1, so the loop would not run,
    ''' but the constructor takes the single-bucket branch in that case.
    ''' </summary>
    Public Shadows ReadOnly Property SeriesOffsetLast() As Integer
        Get
            Return NumberOfSeries - 1
        End Get
    End Property

    ''' <summary>
    ''' Defaults to MachineEvent until the constructor assigns the requested class; like the other
    ''' shadowed members, it is not the base class's DataClass.
    ''' </summary>
    Private m_enmDataClass As ChtByDaysDataPoint.EDataClass = ChtByDaysDataPoint.EDataClass.MachineEvent
    Public Shadows Property DataClass() As ChtByDaysDataPoint.EDataClass
        Get
            Return m_enmDataClass
        End Get
        Private Set(ByVal value As ChtByDaysDataPoint.EDataClass)
            m_enmDataClass = value
        End Set
    End Property
End Class
