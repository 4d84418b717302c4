''' <summary>
''' Holds utilization figures for charting machines. MachineUtilization keeps one machine's cycle
''' count, cycle and idle times and X value, and turns them into per-series tooltips;
''' MachineUtilizationCombined totals chart data points by category for one MachineTool. A combined
''' instance comes only from Create, which stores the tool and point set and then runs
''' MakeCategories before Summarize. Summarize sizes its per-category arrays from Categories.Count
''' and files each point under its category number. CreateCategories builds that numbered category
''' list from the shared chart filter and its event data items, and the indexed Series properties
''' and ToolTip read the totals back by category number.
''' </summary>
Public Class MachineUtilization

    Private m_strMachineName As String = ""
    Private m_intCycleCount As Integer = 0
    Private m_tsCycleTime As TimeSpan = System.TimeSpan.Zero
    Private m_tsIdleTime As TimeSpan = System.TimeSpan.Zero
    Private m_dblXValue As Double
    
    ''' <summary>
    ''' Series ids select what ToolTip and SeriesTimeSpan return; any value other than these two
    ''' members falls to each Select's Case Else.
    ''' </summary>
    Public Enum EUtilizationSeriesId
        IdleTime = 0
        CycleTime = 1
    End Enum

    Default Public ReadOnly Property ToolTip(enmSeries As EUtilizationSeriesId) As String
        Get
            Select Case enmSeries
                Case EUtilizationSeriesId.CycleTime
                    Dim sb As New System.Text.StringBuilder
                    ' Only a negative count drops the count text: 3 cycles of 1:30 give "01:30:00
                    ' (3 cycles)", a count of 1 gives "01:30:00 (1 cycle)", and 0 gives "01:30:00
                    ' (0 cycles)".
                    Select Case Me.CycleCount
                        Case Is < 0
                            sb.Append(Me.CycleTime.ToString)
                        Case 1
                            sb.AppendFormat("{0} (1 cycle)", Me.CycleTime.ToString)
                        Case Else
                            sb.AppendFormat("{0} ({1} cycles)", Me.CycleTime.ToString, Me.CycleCount)
                    End Select
                    Return sb.ToString
                Case EUtilizationSeriesId.IdleTime
                    Return Me.IdleTime.ToString
                Case Else
                    ' Any other series id yields the text of a zero TimeSpan, matching the
                    ' fallback in SeriesTimeSpan.
                    Return (New TimeSpan).ToString
            End Select
        End Get
    End Property

    Public Property MachineName As String
        Get
            Return Me.m_strMachineName
        End Get
        Set(value As String)
            ' Trim is called on the value, so setting Nothing throws a NullReferenceException, and
            ' stored names never carry leading or trailing white space.
            Me.m_strMachineName = value.Trim
        End Set
    End Property

    Public Property CycleCount As Integer
        Get
            Return Me.m_intCycleCount
        End Get
        Set(value As Integer)
            Me.m_intCycleCount = value
        End Set
    End Property

    Public Property CycleTime As TimeSpan
        Get
            Return Me.m_tsCycleTime
        End Get
        Set(value As TimeSpan)
            Me.m_tsCycleTime = value
        End Set
    End Property

    Public Property IdleTime As TimeSpan
        Get
            Return Me.m_tsIdleTime
        End Get
        Set(value As TimeSpan)
            Me.m_tsIdleTime = value
        End Set
    End Property

    Public ReadOnly Property SeriesTimeSpan(enmSeries As EUtilizationSeriesId) As TimeSpan
        Get
            Select Case enmSeries
                Case EUtilizationSeriesId.CycleTime
                    Return Me.CycleTime
                Case EUtilizationSeriesId.IdleTime
                    Return Me.IdleTime
                Case Else
                    ' An unknown series id yields a zero span, so it adds nothing when callers sum
                    ' series.
                    Return New TimeSpan
            End Select
        End Get
    End Property

    Public Shared Function SeriesName(enmSeries As EUtilizationSeriesId) As String
        Select Case enmSeries
            Case EUtilizationSeriesId.CycleTime
                Return "Cycle Time"
            Case EUtilizationSeriesId.IdleTime
                Return "Idle Time"
            Case Else
                ' CStr of an enum gives its numeric value, so an undefined id 2 is named "Series
                ' 2".
                Return "Series " & CStr(enmSeries)
        End Select
    End Function

    Public Property XValue As Double
        Get
            Return Me.m_dblXValue
        End Get
        Set(value As Double)
            Me.m_dblXValue = value
        End Set
    End Property

End Class

''' <summary>
''' The per-category arrays below are indexed directly by Cht7DayDataCategory.Number and stay empty
''' until Summarize reallocates them; the indexed properties read them only through a category.
''' </summary>
Public Class MachineUtilizationCombined

    '''Property SeriesCount
    Private _seriesCount() As Integer = New Integer() {}

    '''Property SeriesTimeSpan
    Private _seriesTimeSpan() As TimeSpan = New TimeSpan() {}

    '''Property SeriesPointList
    Private _seriesPointList() As Generic.List(Of ChtByDaysDataPoint) = New Generic.List(Of ChtByDaysDataPoint)() {}

    Private m_dblXValue As Double

    ''' <summary>
    ''' Starts as Nothing, but both constructors replace it with an empty set and MakeCategories may
    ''' swap in the filter-derived set, so Summarize can always read Count.
    ''' </summary>
    Private _categories As Cht7DayDataCategories = Nothing

    Private _utilizationCombinedDataPointsSet As Cht7DayDataPointsSet = Nothing

    ''' <summary>Gets the categories represented by this instance of UtilizationCombined.</summary>
    Public Property Categories As Cht7DayDataCategories
        Get
            Return Me._categories
        End Get
        Private Set(value As Cht7DayDataCategories)
            Me._categories = value
        End Set
    End Property

    ''' <remarks>
    ''' This Sub is Private.
    ''' You instantiate a UtilizationCombined instance using the Create Shared Function.
    ''' </remarks>
    Private Sub New()
        MyBase.New()

        Me.Categories = New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.EmptySpace)
    End Sub

    Private Sub New(oMachineTool As MachineTool, oDPS As Cht7DayDataPointsSet)
        MyBase.New() 'Object()

        ' An empty set is put in place first, so if CreateCategories returns Nothing the instance
        ' still has Count 0 and Summarize can size its arrays from it.
        Me.Categories = New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.EmptySpace)

        Me.UtilizationCombinedDataPointsSet = oDPS
        Me.MachineTool = oMachineTool
    End Sub

    Public Property UtilizationCombinedDataPointsSet As Cht7DayDataPointsSet
        Get
            Return Me._utilizationCombinedDataPointsSet
        End Get
        Private Set(value As Cht7DayDataPointsSet)
            Me._utilizationCombinedDataPointsSet = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only public way to build an instance; both arguments are required, and Nothing
    ''' throws ArgumentNullException naming the parameter.
    ''' </summary>
    Public Shared Function Create(oMachineTool As MachineTool, oDPS As Cht7DayDataPointsSet) As MachineUtilizationCombined
        If oMachineTool Is Nothing Then
            Throw New ArgumentNullException("oMachineTool")
        End If
        If oDPS Is Nothing Then
            Throw New ArgumentNullException("oDPS")
        End If

        Dim result As New MachineUtilizationCombined(oMachineTool, oDPS)


        ' Order matters: Summarize sizes and bounds its arrays from Categories, so the categories
        ' must be in place before any point is filed.
        result.MakeCategories()
        result.Summarize()
        Return result
    End Function

    Private Sub Summarize()
        Dim oDPS As Cht7DayDataPointsSet = Me.UtilizationCombinedDataPointsSet
        If oDPS Is Nothing Then
            Return
        End If
        ' Points arrive grouped, as a list of ChtByDaysDataPoints holders, each with its own
        ' Points.
        Dim oDPSL As Generic.List(Of ChtByDaysDataPoints) = oDPS.DataPointsSet

        '' Initialize the values in our series arrays
        Me.Cleanup()
        ' A VB array size is its upper bound, so each array gets Count + 2 slots, indices 0 to
        ' Count + 1; with 5 categories numbers 0 through 6 are accepted, and an empty set still
        ' gets 2 slots.
        Me._seriesCount = New Integer(Me.Categories.Count + 1) {}
        Me._seriesTimeSpan = New TimeSpan(Me.Categories.Count + 1) {}
        Me._seriesPointList = New Generic.List(Of ChtByDaysDataPoint)(Me.Categories.Count + 1) {}


        ' All three arrays were just allocated with the same size, so the bounds of the count
        ' array serve for the other two here and in the loop below.
        Dim intLoBound As Integer = Me._seriesCount.GetLowerBound(0)
        Dim intUpBound As Integer = Me._seriesCount.GetUpperBound(0)
        ' Every slot gets a zero count, a zero span and its own empty list, so the += and Add in
        ' the loop below never meet Nothing.
        For intCatNumber As Integer = intLoBound To intUpBound
            Me._seriesCount(intCatNumber) = 0
            Me._seriesTimeSpan(intCatNumber) = New TimeSpan
            Me._seriesPointList(intCatNumber) = New Generic.List(Of ChtByDaysDataPoint)
        Next


        ' Each point is filed under its category's number: two points in category 3 lasting
        ' 00:10:00 each leave count 2, span 00:20:00 and both points in list 3. Points with no
        ' category, or with a number outside the bounds, are dropped without error.
        For Each oDPH As ChtByDaysDataPoints In oDPSL
            For Each oDP As ChtByDaysDataPoint In oDPH.Points
                If oDP.Category IsNot Nothing Then
                    Dim intCatNumber As Integer = oDP.Category.Number
                    If intCatNumber >= intLoBound And intCatNumber <= intUpBound Then
                        Me._seriesCount(intCatNumber) += 1
                        Me._seriesTimeSpan(intCatNumber) += oDP.DisplayedDuration
                        Me._seriesPointList(intCatNumber).Add(oDP)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Empties the old arrays before Summarize replaces them; on the call from Create all three are
    ''' still the empty initial arrays, so each Length check skips its loop.
    ''' </summary>
    Private Sub Cleanup()
        If Me._seriesCount IsNot Nothing AndAlso Me._seriesCount.Length <> 0 Then
            Dim intLoBound As Integer = Me._seriesCount.GetLowerBound(0)
            Dim intUpBound As Integer = Me._seriesCount.GetUpperBound(0)
            For intCatNumber As Integer = intLoBound To intUpBound
                ' Assigning Nothing to an Integer or TimeSpan slot stores the type's default
                ' value, 0 or a zero span.
                Me._seriesCount(intCatNumber) = Nothing
            Next
        End If

        If Me._seriesTimeSpan IsNot Nothing AndAlso Me._seriesTimeSpan.Length <> 0 Then
            Dim intLoBound As Integer = Me._seriesTimeSpan.GetLowerBound(0)
            Dim intUpBound As Integer = Me._seriesTimeSpan.GetUpperBound(0)
            For intCatNumber As Integer = intLoBound To intUpBound
                Me._seriesTimeSpan(intCatNumber) = Nothing
            Next
        End If

        If Me._seriesPointList IsNot Nothing AndAlso Me._seriesPointList.Length <> 0 Then
            Dim intLoBound As Integer = Me._seriesPointList.GetLowerBound(0)
            Dim intUpBound As Integer = Me._seriesPointList.GetUpperBound(0)
            For intCatNumber As Integer = intLoBound To intUpBound
                Dim lstDP As Generic.List(Of ChtByDaysDataPoint) = Me._seriesPointList(intCatNumber)
                If lstDP IsNot Nothing Then
                    ' Clearing empties the list object itself, so a list a caller got earlier from
                    ' SeriesPointList becomes empty too.
                    lstDP.Clear()
                    lstDP = Nothing
                End If
                Me._seriesPointList(intCatNumber) = Nothing
            Next
        End If
    End Sub

    Private Sub MakeCategories()
        ' When CreateCategories returns Nothing, the constructor's empty set is kept rather than
        ' being replaced with Nothing.
        Dim oCats As Cht7DayDataCategories = CreateCategories()
        If oCats IsNot Nothing Then
            Me.Categories = oCats
        End If
    End Sub

    ''' <summary>
    ''' The categories of MakeCategories; MEvSessionDataPoints uses them too, so that the points'
    ''' category numbers index this set.
    ''' </summary>
    Friend Shared Function CreateCategories() As Cht7DayDataCategories
        Dim oFilter As ChartFilter = Parameters.Filter
        ' With no chart filter there is nothing to derive categories from, and MakeCategories
        ' falls back to the existing set.
        If oFilter Is Nothing Then
            Return Nothing
        End If

        ' True only when the filter enables the event identifier and its value has at least one
        ' character; Len of Nothing is 0, so a Nothing value counts as unusable.
        Dim blnEventIdOK As Boolean = (oFilter.EnabledEventIdentifier And (0 < Len(oFilter.EventIdentifierValue)))
        Dim lstDataItems As Generic.List(Of MEvDataItem) = oFilter.GetEventDataItemList

        ' Each category below is added with oCats.Count as its number, so numbers run 0, 1, 2 in
        ' the order of adding and match the array indices that Summarize fills.
        Dim oCats As Cht7DayDataCategories = New Cht7DayDataCategories(Cht7DayDataCategory.EDisplayNoDataRule.EmptySpace)

        ' Enum.GetValues returns the members in a fixed order by value, which fixes the category
        ' order; members with no Case here add nothing.
        For Each enmCat As MEvDataPoints.ESeriesCategory In [Enum].GetValues(GetType(MEvDataPoints.ESeriesCategory))
            Select Case enmCat
                Case MEvDataPoints.ESeriesCategory.Undefined
                    ' Undefined is the only category marked as a standard missing value; it,
                    ' OFFLine and Production do not show associated data.
                    oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.IsStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
                Case MEvDataPoints.ESeriesCategory.OFFLine
                    oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
                Case MEvDataPoints.ESeriesCategory.Production
                    oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
                Case MEvDataPoints.ESeriesCategory.ProductionCycle
                    ' ProductionCycle and SessionCycle differ from the three above by showing
                    ' associated data, and SessionCycle is keyed with the NotScheduledForWork
                    ' subcategory instead of NoIdentifierA1.
                    oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
                Case MEvDataPoints.ESeriesCategory.SessionCycle
                    oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NotScheduledForWork, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NotScheduledForWork, Nothing)
                Case MEvDataPoints.ESeriesCategory.Session
                    ' One category is added per data item and per active subcategory that passes
                    ' the rule below; subcategories with no Case keep False and add nothing.
                    For Each oMEV As MEvDataItem In lstDataItems
                        For Each enmSbA As MEvDataPoints.ESeriesSubcategoryActive In [Enum].GetValues(GetType(MEvDataPoints.ESeriesSubcategoryActive))
                            Dim blnShowSeriesType As Boolean = False
                            Select Case enmSbA
                                Case MEvDataPoints.ESeriesSubcategoryActive.Set
                                    ' The rules are the same for Set and Running. An item without
                                    ' an identifier requirement gets Set and Running only. One
                                    ' that requires it gets the A1 and A2 variants when the event
                                    ' identifier is usable, or Set, SetwVerificationA1, Running
                                    ' and RunningwVerificationA1 when it is not, so four
                                    ' categories either way.
                                    blnShowSeriesType = (Not oMEV.Properties.RequiresIdentifier) Or (Not blnEventIdOK)
                                Case MEvDataPoints.ESeriesSubcategoryActive.SetwVerificationA1
                                    blnShowSeriesType = oMEV.Properties.RequiresIdentifier
                                Case MEvDataPoints.ESeriesSubcategoryActive.SetwVerificationA2
                                    blnShowSeriesType = oMEV.Properties.RequiresIdentifier And blnEventIdOK

                                Case MEvDataPoints.ESeriesSubcategoryActive.Running
                                    blnShowSeriesType = (Not oMEV.Properties.RequiresIdentifier) Or (Not blnEventIdOK)
                                Case MEvDataPoints.ESeriesSubcategoryActive.RunningwVerificationA1
                                    blnShowSeriesType = oMEV.Properties.RequiresIdentifier
                                Case MEvDataPoints.ESeriesSubcategoryActive.RunningwVerificationA2
                                    blnShowSeriesType = oMEV.Properties.RequiresIdentifier And blnEventIdOK

                                Case MEvDataPoints.ESeriesSubcategoryActive.NotScheduledForWork
                                    ' Never added per item; the not-scheduled case appears only as
                                    ' the SessionCycle category.
                                    blnShowSeriesType = False
                            End Select
                            If blnShowSeriesType Then
                                oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, enmSbA, oMEV), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, enmCat, MEvDataPoints.ESeriesSubCategoryCombined.None, enmSbA, oMEV)
                            End If
                        Next
                    Next
                Case MEvDataPoints.ESeriesCategory.SessionSetup
                    ' Setup categories exist only with more than one data item, and since only the
                    ' None combined subcategory passes, at most one is added.
                    If 1 < lstDataItems.Count Then
                        For Each enmSbC As MEvDataPoints.ESeriesSubCategoryCombined In [Enum].GetValues(GetType(MEvDataPoints.ESeriesSubCategoryCombined))
                            Dim blnShowSbC As Boolean = False
                            Select Case enmSbC
                                Case MEvDataPoints.ESeriesSubCategoryCombined.None
                                    blnShowSbC = True
                                Case Else
                                    blnShowSbC = False
                            End Select
                            If blnShowSbC Then
                                oCats.AddCategorySession(oCats.Count, MEvSessionDataPoints.CategoryName(enmCat, enmSbC, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, enmCat, enmSbC, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
                            End If
                        Next
                    End If
            End Select
        Next

        Return oCats
    End Function

    ''' <summary>This Property gets the tool tip text of the specified category.</summary>
    ''' <param name="oCategory">The category for which the tool tip is needed.</param>
    ''' <returns><see cref="System.String">String</see></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property ToolTip(ByVal oCategory As Cht7DayDataCategory) As String
        Get
            If oCategory Is Nothing Then
                Return (System.TimeSpan.Zero.ToString())
            Else
                Dim sbTT As New System.Text.StringBuilder
                ' With category Production, a total of 1 hour 15 minutes and 4 points, this gives
                ' "Production: 01:15:00 (count = 4)"; a Nothing category gives "00:00:00".
                sbTT.AppendFormat("{0}: {1} (count = {2})", _
                                  oCategory.Name, _
                                  Me.SeriesTimeSpan(oCategory), _
                                  Me.SeriesCount(oCategory))
                Return sbTT.ToString()
            End If
        End Get
    End Property

    ''' <summary>This Property gets the time span accumulated for the specified category.</summary>
    ''' <param name="oCategory">The category for which the time span is needed.</param>
    ''' <returns><see cref="System.TimeSpan">TimeSpan</see></returns>
    ''' <remarks></remarks>
    Public Property SeriesTimeSpan(ByVal oCategory As Cht7DayDataCategory) As TimeSpan
        Get
            ' Handle invalid values
            If oCategory Is Nothing Then
                Return (System.TimeSpan.Zero)
            End If
            ' Bounds come from the array, not from Categories: with 5 categories, numbers up to 6
            ' read a zero span, and 7 or a negative number also yields zero instead of throwing.
            Dim blnCatNumOutRange As Boolean = (oCategory.Number < Me._seriesTimeSpan.GetLowerBound(0)) OrElse (Me._seriesTimeSpan.GetUpperBound(0) < oCategory.Number)
            If blnCatNumOutRange Then
                Return (System.TimeSpan.Zero)
            End If

            Return Me._seriesTimeSpan(oCategory.Number)
        End Get
        Private Set(ByVal value As TimeSpan)
            ' Nothing or out-of-range categories are ignored without error.
            If oCategory IsNot Nothing Then
                If oCategory.Number >= Me._seriesTimeSpan.GetLowerBound(0) _
                    And oCategory.Number <= Me._seriesTimeSpan.GetUpperBound(0) Then

                    Me._seriesTimeSpan(oCategory.Number) = value
                End If
            End If
        End Set
    End Property

    Public Property SeriesPointList(ByVal oCategory As Cht7DayDataCategory) As Generic.List(Of ChtByDaysDataPoint)
        Get
            ' Handle invalid values
            If oCategory Is Nothing Then
                Return (Nothing)
            End If
            ' The point list array is allocated alongside the time span array in Summarize with
            ' the same bounds, so those bounds are checked here.
            Dim blnCatNumOutRange As Boolean = (oCategory.Number < Me._seriesTimeSpan.GetLowerBound(0)) OrElse (Me._seriesTimeSpan.GetUpperBound(0) < oCategory.Number)
            If blnCatNumOutRange Then
                Return (Nothing)
            End If

            ' Returns the stored list itself, so changes a caller makes show up in this instance,
            ' and a later Cleanup empties it.
            Return Me._seriesPointList(oCategory.Number)
        End Get
        Private Set(ByVal value As Generic.List(Of ChtByDaysDataPoint))
            If oCategory IsNot Nothing Then
                If oCategory.Number >= Me._seriesTimeSpan.GetLowerBound(0) _
                    And oCategory.Number <= Me._seriesTimeSpan.GetUpperBound(0) Then

                    Me._seriesPointList(oCategory.Number) = value
                End If
            End If
        End Set
    End Property

    ''' <summary>This Property gets the count of values accumulated for the specified category.</summary>
    ''' <param name="oCategory">The category for which the count is needed.</param>
    ''' <returns><see cref="System.Int32">Int32</see></returns>
    ''' <remarks></remarks>
    Public Property SeriesCount(ByVal oCategory As Cht7DayDataCategory) As Integer
        Get
            ' Handle invalid values
            If oCategory Is Nothing Then
                Return (0)
            End If

            ' The number must lie within the array bounds, which holds for any category from
            ' Categories once Create has run; any other number raises IndexOutOfRangeException.
            Return Me._seriesCount(oCategory.Number)
        End Get
        Private Set(ByVal value As Integer)
            If oCategory IsNot Nothing Then
                If oCategory.Number >= Me._seriesCount.GetLowerBound(0) _
                    And oCategory.Number <= Me._seriesCount.GetUpperBound(0) Then

                    Me._seriesCount(oCategory.Number) = value
                End If
            End If
        End Set
    End Property

    Private _machineTool As MachineTool = Nothing

    Public Property MachineTool As MachineTool
        Get
            Return Me._machineTool
        End Get
        Private Set(value As MachineTool)
            Me._machineTool = value
        End Set
    End Property

    ''' <summary>This shared Function gets the series name of the specified category.</summary>
    ''' <param name="oCategory">The category for which the name is needed.</param>
    ''' <returns><see cref="System.String">String</see></returns>
    ''' <remarks></remarks>
    Public Shared Function SeriesName(ByVal oCategory As Cht7DayDataCategory) As String
        If oCategory Is Nothing Then
            ' Unlike MachineUtilization.SeriesName, a missing category throws rather than falling
            ' back to a generated name.
            Throw New ArgumentNullException("oCategory")
        End If
        Return oCategory.Name
    End Function

    Public Property XValue() As Double
        Get
            Return Me.m_dblXValue
        End Get
        Set(ByVal value As Double)
            Me.m_dblXValue = value
        End Set
    End Property

End Class
