Option Strict On
Option Explicit On


Public MustInherit Class MEvDataPoint
    Inherits ChtDataPoint

    Protected Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift)
        MyBase.New(r, oShift)
    End Sub

    Protected Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
        MyBase.New(r, oShift, c)
    End Sub

    Public MustOverride ReadOnly Property IsException() As Boolean

    ''' <summary>
    ''' Nothing when the underlying record is not an MEvDataRecord. DataItem and IdentifierValue
    ''' need this to be set.
    ''' </summary>
    Public ReadOnly Property EvDataRecord() As MEvDataRecord
        Get
            Return TryCast(DataRecord, MEvDataRecord)
        End Get
    End Property

    Private m_DataItem As MEvDataItem = Nothing
    ''' <summary>
    ''' Looked up by the record's DataItemNumber, not its RecordId. Only a found item is cached,
    ''' so a failed lookup runs again on the next access.
    ''' </summary>
    Public ReadOnly Property DataItem() As MEvDataItem
        Get
            If m_DataItem Is Nothing Then
                'Retrieve DataItem based on matching id.
                m_DataItem = TryCast(MyData.MachineEventHandler.DataItems.ItemByDataItemNumber(EvDataRecord.DataItemNumber), MEvDataItem)
            End If
            Return m_DataItem
        End Get
    End Property

    Public ReadOnly Property IdentifierValue() As String
        Get
            Return EvDataRecord.IdentifierValue
        End Get
    End Property

End Class

Public MustInherit Class MEvDataPoints
#Region "Constants"
    Protected Const m_lngcNumberOfDays As Long = 7
#End Region

#Region "Point Categorization"
    ''' <summary>
    ''' Unlike the other properties, this is publicly settable. Its default shows missing data
    ''' under a named category.
    ''' </summary>
    Public Property Categories() As Cht7DayDataCategories = New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.NamedCategory)

    'data categories...preliminary.  Used for both grid counts and chart data (legacy).
    Public Enum ESeriesCategory
        NoData         'includes all active data for unidentified identifiers
        Idle
        OutsideOfShiftIdleNoData
        OutsideOfShiftActive 'Active with no identifier (will warrant a new view)
        NotScheduledForWork
        Combined
        Active
        ' By-days session categories and the categories the chart code tests.
        Primary
        Secondary
        ProductionNormal
        ProductionFootNoteA
        ProductionException
        InCycle
        Normal
        CurrentStatus
        OutOfShift
        FeedrateOverrideLevels
        SpindleOverrideLevels
        SessionPeriodValidDataStarts
        SessionPeriodDataPointMissing
        ' Utilization categories: MachineUtilizationCombined numbers them in this order.
        Undefined
        OFFLine
        Production
        ProductionCycle
        SessionCycle
        Session
        SessionSetup
    End Enum

    Public Enum ESeriesSubCategoryCombined
        None = 0
        A
        B
    End Enum

    Public Enum ESeriesSubcategoryActive
        NoIdentifierA1
        MatchingIdentifierA
        OtherIdentifierA
        NoIdentifierException
        MatchingIdentifierException
        OtherIdentifierException
        NotScheduledForWork
        ' Utilization: idle (set) and running time of a session, plain or by identifier check.
        [Set]
        SetwVerificationA1
        SetwVerificationA2
        Running
        RunningwVerificationA1
        RunningwVerificationA2
    End Enum
#End Region

#Region "Shift, time constraints"
    Private m_dtmStartDate As Date = Date.Today 'Invalid value until set.
    Private m_dtmEndDate As Date = Date.Today
    Public Property StartDate() As Date
        Get
            Return m_dtmStartDate
        End Get
        Private Set(ByVal value As Date)
            m_dtmStartDate = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return m_dtmEndDate
        End Get
        Private Set(ByVal value As Date)
            m_dtmEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a no-shift object until the constructor replaces it.
    ''' </summary>
    Private _Shift As MEvShift = MEvShift.CreateNoShift()
    Property Shift() As MEvShift
        'Note Shift.DayCategories.StartTimeOfDay() & Shift.DayCategories.EndTimeOfDay() are analogous to the StartDate & EndDate
        Get
            Return _Shift
        End Get
        Private Set(ByVal value As MEvShift)
            _Shift = value
        End Set
    End Property
#End Region

#Region "Style Identification"
    Public Enum StyleId
        SevenDay
        Utilization
        OneDay
        ' The names the bucket layout of Cht7DayDataPointsSet uses: seven day bars, one bar over
        ' the whole span, one bar for the day.
        Compressed1Day = SevenDay
        Summary7Day = Utilization
        DailyDetail = OneDay
    End Enum

    Private _styleId As StyleId = StyleId.SevenDay
    Public Property Style() As StyleId
        Get
            Return _styleId
        End Get
        Private Set(ByVal value As StyleId)
            _styleId = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Private, so derived classes must pass dates, shift and style through the protected
    ''' constructor.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The setters are private, so these four values are fixed here. A Nothing shift replaces
    ''' the no-shift default with Nothing.
    ''' </summary>
    Protected Sub New(ByVal dtmStartDate As Date, ByVal dtmEndDate As Date, ByVal oShift As MEvShift, ByVal enmStyleId As StyleId)
        StartDate = dtmStartDate
        EndDate = dtmEndDate
        Shift = oShift
        Style = enmStyleId
    End Sub

    ''' <summary>
    ''' The window of the session and file transfer charts: for OneDay the day of the filter's
    ''' start, or of dtmUpdateTime when no start is enabled; else the seven days of
    ''' MEvStateDataPoints.Create.
    ''' </summary>
    Protected Shared Sub GetWindow(ByVal enmStyleId As StyleId, ByVal dtmUpdateTime As Date, ByRef dtmStartDate As Date, ByRef dtmEndDate As Date)
        dtmStartDate = dtmUpdateTime
        If Utility.Parameters.Filter.EnabledTimeSpanStartDate Then dtmStartDate = Utility.Parameters.Filter.TimeSpanStartDate
        If enmStyleId = StyleId.OneDay Then
            dtmStartDate = dtmStartDate.Date
            dtmEndDate = dtmStartDate.AddDays(1)
        Else
            If DateAdd("d", -6, dtmUpdateTime.Date) < dtmStartDate Then dtmStartDate = DateAdd("d", -6, dtmUpdateTime.Date)
            dtmEndDate = DateAdd("d", m_lngcNumberOfDays, dtmStartDate)
        End If
    End Sub

    ''' <summary>
    ''' Publishes this window as the report's effective span.
    ''' </summary>
    Protected Sub PublishEffectiveDates(ByVal dtmUpdateTime As Date)
        Utility.Parameters.EffectiveStartDate = StartDate
        Utility.Parameters.EffectiveEndDate = EndDate
        Utility.Parameters.EffectiveDateCalculationTime = dtmUpdateTime
    End Sub

End Class
