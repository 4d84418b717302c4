Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

''' <summary>
''' One machine event session placed on the chart. A SessionClose record holds the idle time
''' before the session (IdleTime.StartTime to ElapsedTime.StartTime) and the session itself (to
''' its time stamp); a SessionOpen record is a session still running since its time stamp.
''' Sessions of one category that follow each other with no idle time consolidate into the first.
''' </summary>
Public Class MEvSessionDataPoint
  Inherits MEvDataPoint

  Private m_lstConsolidatedPoints As New List(Of ChtDataPoint)

  Protected Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift)
    MyBase.New(r, oShift)
  End Sub
  Protected Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
    MyBase.New(r, oShift, c)
  End Sub

  ''' <summary>
  ''' Returns Nothing when r is Nothing.
  ''' </summary>
  Public Shared Function CreateUncategorized(ByVal r As MEvDataRecord, ByVal oShift As MEvShift) As MEvSessionDataPoint
    If r Is Nothing Then
      Return Nothing
    Else
      Return New MEvSessionDataPoint(r, oShift)
    End If
  End Function
  ''' <summary>
  ''' Returns Nothing when either the record or the category is Nothing.
  ''' </summary>
  Public Overloads Shared Function CreateCategorized(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory) As MEvSessionDataPoint
    If r Is Nothing OrElse c Is Nothing Then
      Return Nothing
    Else
      Return New MEvSessionDataPoint(r, oShift, c)
    End If
  End Function
  Protected Overrides Function CreateCategorized(ByVal c As Cht7DayDataCategory) As ChtDataPoint
    Return CreateCategorized(Me.EvDataRecord, Me.Shift, c)
  End Function

#Region "Times"
  Private ReadOnly Property IsClose As Boolean
    Get
      Return MyBase.EvDataRecord.Value.RoleId = MEvConstants.EMEvValueRoleId.SessionClose
    End Get
  End Property

  Public ReadOnly Property HasIdleStart As Boolean
    Get
      Return MyBase.EvDataRecord.IdleTime.Exists
    End Get
  End Property

  Public ReadOnly Property IdleStart As DateTime
    Get
      Return MyBase.EvDataRecord.IdleTime.StartTime
    End Get
  End Property

  ''' <summary>
  ''' The elapsed time start of a closed session; the time stamp of an open one.
  ''' </summary>
  Public ReadOnly Property SessionStart As DateTime
    Get
      With MyBase.EvDataRecord
        If IsClose AndAlso .ElapsedTime.Exists Then
          Return .ElapsedTime.StartTime
        Else
          Return .DateTimeStamp
        End If
      End With
    End Get
  End Property

  ''' <summary>
  ''' Only a SessionClose record with a time stamp ends its session.
  ''' </summary>
  Public ReadOnly Property HasSessionEnd As Boolean
    Get
      Return IsClose AndAlso MyBase.EvDataRecord.DateTimeStampExists
    End Get
  End Property

  ''' <summary>
  ''' The end of this session alone, before any consolidated session.
  ''' </summary>
  Public ReadOnly Property HeadSessionEnd As DateTime
    Get
      Return MyBase.EvDataRecord.DateTimeStamp
    End Get
  End Property

  ''' <summary>
  ''' The end of the last consolidated session, or of this one.
  ''' </summary>
  Public ReadOnly Property SessionEnd As DateTime
    Get
      If IsConsolidated Then
        Return DirectCast(m_lstConsolidatedPoints.Last, MEvSessionDataPoint).SessionEnd
      End If
      Return HeadSessionEnd
    End Get
  End Property
#End Region

#Region "Categories"
  ''' <summary>
  ''' The session's own category: of a chart by days ProductionNormal or ProductionException for
  ''' its data item, of a utilization chart the Running subcategory for its data item.
  ''' </summary>
  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories) As Cht7DayDataCategory
    Return FindCategory(categories, False)
  End Function
  ''' <summary>
  ''' The category of the reference point when it has one in the set.
  ''' </summary>
  Public Overrides Function GetCategory(ByVal categories As Cht7DayDataCategories, ByVal dpReference As ChtDataPoint) As Cht7DayDataCategory
    If dpReference IsNot Nothing AndAlso dpReference.Category IsNot Nothing Then
      Dim c As Cht7DayDataCategory = categories.FindMatch(dpReference.Category)
      If c IsNot Nothing Then Return c
    End If
    Return GetCategory(categories)
  End Function

  ''' <summary>
  ''' The category of the idle time before the session: Idle of a chart by days, the Set
  ''' subcategory for its data item of a utilization chart.
  ''' </summary>
  Friend Function GetIdleCategory(ByVal categories As Cht7DayDataCategories) As Cht7DayDataCategory
    Return FindCategory(categories, True)
  End Function

  ''' <summary>
  ''' Categories are found by name, since a session category keeps no data item (it has a no-data
  ''' colour type).
  ''' </summary>
  Private Function FindCategory(ByVal categories As Cht7DayDataCategories, ByVal blnIdle As Boolean) As Cht7DayDataCategory
    Dim di As MEvDataItem = MyBase.EvDataRecord.DataItemObject
    Dim strByDays As String
    Dim strUtilization As String = MEvSessionDataPoints.CategoryName(MEvDataPoints.ESeriesCategory.Session, MEvDataPoints.ESeriesSubCategoryCombined.None, UtilizationSubcategory(blnIdle), di)
    If blnIdle Then
      strByDays = MEvSessionDataPoints.CategoryName(MEvDataPoints.ESeriesCategory.Idle, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
    ElseIf IsException Then
      strByDays = MEvSessionDataPoints.CategoryName(MEvDataPoints.ESeriesCategory.ProductionException, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierException, di)
    Else
      strByDays = MEvSessionDataPoints.CategoryName(MEvDataPoints.ESeriesCategory.ProductionNormal, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, di)
    End If
    For Each c As Cht7DayDataCategory In categories
      If c.Name = strByDays OrElse c.Name = strUtilization Then Return c
    Next c
    Return Nothing
  End Function

  ''' <summary>
  ''' Utilization splits a data item that requires an identifier by the check of the identifier:
  ''' A2 when it matches the filter's event identifier, A1 when it does not or, with no filter
  ''' identifier, when it is valid.
  ''' </summary>
  Private Function UtilizationSubcategory(ByVal blnIdle As Boolean) As MEvDataPoints.ESeriesSubcategoryActive
    Dim f As ChartFilter = Utility.Parameters.Filter
    Dim intLevel As Integer = 0
    Dim di As MEvDataItem = MyBase.EvDataRecord.DataItemObject
    If di IsNot Nothing AndAlso di.Properties.RequiresIdentifier Then
      If f.EnabledEventIdentifier AndAlso f.EventIdentifierValue.Length > 0 Then
        If MyBase.EvDataRecord.IdentifierValue = f.EventIdentifierValue Then intLevel = 2 Else intLevel = 1
      ElseIf MyBase.EvDataRecord.IdentifierStatusId = MEvConstants.EMEvIdentifierStatusId.Valid Then
        intLevel = 1
      End If
    End If
    If blnIdle Then
      Return CType(MEvDataPoints.ESeriesSubcategoryActive.Set + intLevel, MEvDataPoints.ESeriesSubcategoryActive)
    Else
      Return CType(MEvDataPoints.ESeriesSubcategoryActive.Running + intLevel, MEvDataPoints.ESeriesSubcategoryActive)
    End If
  End Function
#End Region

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
      Return MyBase.EvDataRecord.Value.StatusId <> MEvConstants.EMEvValueStatusId.Normal
    End Get
  End Property

#Region "Consolidation"
  Public Overrides ReadOnly Property IsConsolidated As Boolean
    Get
      Return m_lstConsolidatedPoints.Count > 0
    End Get
  End Property

  ''' <summary>
  ''' Takes dp in when it is a session of the same category that starts where this one (with the
  ''' sessions already taken in) ends.
  ''' </summary>
  Public Overrides Function TryConsolidate(ByVal dp As ChtDataPoint) As Boolean
    Dim sdp As MEvSessionDataPoint = TryCast(dp, MEvSessionDataPoint)
    If sdp Is Nothing OrElse sdp Is Me OrElse Me.Category Is Nothing OrElse sdp.Category Is Nothing Then Return False
    If m_lstConsolidatedPoints.Contains(sdp) Then Return True
    If sdp.Category.Number <> Me.Category.Number OrElse Not Me.HasSessionEnd OrElse sdp.SessionStart <> Me.SessionEnd Then Return False
    m_lstConsolidatedPoints.Add(sdp)
    Return True
  End Function

  Public Overrides ReadOnly Property ConsolidatedPoints As ReadOnlyCollection(Of ChtDataPoint)
    Get
      Return m_lstConsolidatedPoints.AsReadOnly
    End Get
  End Property

  Public Overrides Function MakeFormatContext() As ChtDataRecord.FormatContext
    If IsConsolidated Then
      Return ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.ConsolidatedPoint)
    Else
      Return ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.Singleton)
    End If
  End Function
#End Region
End Class

''' <summary>
''' Holds the session points of one or more data items for one window and turns them into day
''' bars: the sessions, the idle time before them, the overlap of several data items, and the
''' standard missing category where there is no data.
''' </summary>
Public Class MEvSessionDataPoints
  Inherits MEvDataPoints

  Private _Items As New List(Of MEvSessionDataPoint)

  Public ReadOnly Property Items As ReadOnlyCollection(Of MEvSessionDataPoint)
    Get
      Return _Items.AsReadOnly
    End Get
  End Property

  Private Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal shift As MEvShift, ByVal styleId As MEvDataPoints.StyleId)
    MyBase.New(startDate, endDate, shift, styleId)
  End Sub

  ''' <summary>
  ''' The seven-day window of MEvStateDataPoints.Create; for OneDay the day of the filter's start,
  ''' or of dtmUpdateTime when no start is enabled. The categories are those of the filter's data
  ''' items: for Utilization those of MachineUtilizationCombined, else No Data, Idle, Combined
  ''' (several items) and a normal and an exception category per item.
  ''' </summary>
  Public Shared Function Create(ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As DateTime) As MEvSessionDataPoints
    Dim f As ChartFilter = Utility.Parameters.Filter
    Dim dtmStartDate As DateTime
    Dim dtmEndDate As DateTime
    Dim m As MEvSessionDataPoints
    Dim lstItems As List(Of MEvDataItem) = f.GetEventDataItemList

    GetWindow(styleId, dtmUpdateTime, dtmStartDate, dtmEndDate)
    m = New MEvSessionDataPoints(dtmStartDate, dtmEndDate, f.GetShift, styleId)

    If styleId = MEvDataPoints.StyleId.Utilization Then
      m.Categories = MachineUtilizationCombined.CreateCategories()
    Else
      With m.Categories
        .AddCategorySession(0, CategoryName(ESeriesCategory.NoData, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.IsStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.DoesNotShow, ESeriesCategory.NoData, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
        .AddCategorySession(1, CategoryName(ESeriesCategory.Idle, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, ESeriesCategory.Idle, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
        If 1 < lstItems.Count Then
          .AddCategorySession(2, CategoryName(ESeriesCategory.Combined, ESeriesSubCategoryCombined.A, ESeriesSubcategoryActive.NoIdentifierA1, Nothing), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, ESeriesCategory.Combined, ESeriesSubCategoryCombined.A, ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
        End If
        For Each di As MEvDataItem In lstItems
          .AddCategorySession(.HighestNumber + 1, CategoryName(ESeriesCategory.ProductionNormal, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, di), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, ESeriesCategory.ProductionNormal, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierA1, di)
          .AddCategorySession(.HighestNumber + 1, CategoryName(ESeriesCategory.ProductionException, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierException, di), Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue, Cht7DayDataCategory.EShowAssociatedDataRule.Shows, ESeriesCategory.ProductionException, ESeriesSubCategoryCombined.None, ESeriesSubcategoryActive.NoIdentifierException, di)
        Next di
      End With
    End If

    m.PublishEffectiveDates(dtmUpdateTime)
    Return m
  End Function

  ''' <summary>
  ''' Examples: "No Data", "Session Cycle", "Mill: Running with Verification A1", "Mill: Exception".
  ''' </summary>
  Public Shared Function CategoryName(ByVal enmCategory As ESeriesCategory, ByVal enmCombined As ESeriesSubCategoryCombined, ByVal enmActive As ESeriesSubcategoryActive, ByVal oDI As MEvDataItem) As String
    Dim strName As String
    Select Case enmCategory
      Case ESeriesCategory.Undefined, ESeriesCategory.NoData
        strName = "No Data"
      Case ESeriesCategory.Session
        strName = enmActive.ToString
      Case ESeriesCategory.ProductionNormal
        strName = ""
      Case ESeriesCategory.ProductionException
        strName = "Exception"
      Case Else
        strName = enmCategory.ToString
    End Select
    strName = Regex.Replace(strName, "(?<=[a-z])(?=[A-Z0-9])", " ").Replace("w Verification", " with Verification")
    If oDI Is Nothing Then Return strName
    If strName.Length = 0 Then Return oDI.ItemName
    Return oDI.ItemName & ": " & strName
  End Function

  Public Sub Add(ByVal p As MEvSessionDataPoint)
    _Items.Add(p)
  End Sub

  ''' <summary>
  ''' A new set over this window holding the points of both sets by session start, so that the
  ''' bars show where the data items overlap. The categories of this set are kept.
  ''' </summary>
  Public Function Merge(ByVal other As MEvSessionDataPoints, ByVal dtmUpdateTime As DateTime) As MEvSessionDataPoints
    Dim m As New MEvSessionDataPoints(StartDate, EndDate, Shift, Style)
    m.Categories = Me.Categories
    m._Items.AddRange(Me._Items)
    If other IsNot Nothing Then m._Items.AddRange(other._Items)
    m._Items.Sort(Function(a As MEvSessionDataPoint, b As MEvSessionDataPoint) a.SessionStart.CompareTo(b.SessionStart))
    Return m
  End Function

  ''' <summary>
  ''' One span of the timeline: idle time or a session, with its categorized point.
  ''' </summary>
  Private Structure SessionSpan
    Public BeginTime As DateTime
    Public EndTime As DateTime
    Public IsIdle As Boolean
    Public Point As MEvSessionDataPoint
  End Structure

  ''' <summary>
  ''' Cuts every day of the window at each start and end of an idle time or session. A piece takes
  ''' the session covering it, the combined category when sessions of several data items cover it,
  ''' else the idle time covering it, else the standard missing value. Neighbouring pieces of one
  ''' category join, and back-to-back sessions consolidate. Open sessions run to dtmUpdateTime, and
  ''' nothing after the current time is drawn. Days are padded to the same number of points.
  ''' </summary>
  Public Function Make7DayDataPointsSet(ByVal dtmUpdateTime As DateTime) As Cht7DayDataPointsSet
    Dim r As Cht7DayDataPointsSet = Cht7DayDataPointsSet.Create(ChtByDaysDataPoint.EDataClass.MachineEvent, MyBase.StartDate, MyBase.EndDate, MyBase.Shift, MyBase.Categories, MyBase.Style)
    Dim lstSpans As New List(Of SessionSpan)
    Dim oCombined As Cht7DayDataCategory = Nothing
    Dim dtmNow As DateTime = Now()
    Dim intMostPoints As Integer = 0

    If r Is Nothing Then Return Nothing
    For Each c As Cht7DayDataCategory In MyBase.Categories
      If c.SessionSeriesCategoryId = ESeriesCategory.Combined OrElse c.SessionSeriesCategoryId = ESeriesCategory.SessionSetup Then oCombined = c
    Next c
    For Each p As MEvSessionDataPoint In _Items
      Dim s As SessionSpan
      s.Point = MEvSessionDataPoint.CreateCategorized(p.EvDataRecord, p.Shift, p.GetIdleCategory(MyBase.Categories))
      If p.HasIdleStart AndAlso s.Point IsNot Nothing Then
        s.BeginTime = p.IdleStart
        s.EndTime = p.SessionStart
        s.IsIdle = True
        lstSpans.Add(s)
      End If
      s.Point = MEvSessionDataPoint.CreateCategorized(p.EvDataRecord, p.Shift, p.GetCategory(MyBase.Categories))
      If s.Point IsNot Nothing Then
        s.BeginTime = p.SessionStart
        If p.HasSessionEnd Then s.EndTime = p.HeadSessionEnd Else s.EndTime = dtmUpdateTime
        s.IsIdle = False
        lstSpans.Add(s)
      End If
    Next p

    For Each bdps As ChtByDaysDataPoints In r.DataPointsSet
      Dim dp7DDP As Cht7DayDataPoints = TryCast(bdps, Cht7DayDataPoints)
      If dp7DDP Is Nothing Then Continue For
      Dim dtmDayEnd As DateTime = dp7DDP.EndTime
      If dtmNow < dtmDayEnd Then dtmDayEnd = dtmNow
      Dim lstCuts As New SortedSet(Of DateTime)
      If dp7DDP.BeginTime < dtmDayEnd Then
        lstCuts.Add(dp7DDP.BeginTime)
        lstCuts.Add(dtmDayEnd)
      End If
      For Each s As SessionSpan In lstSpans
        If s.BeginTime < dtmDayEnd AndAlso dp7DDP.BeginTime < s.EndTime Then
          If dp7DDP.BeginTime < s.BeginTime Then lstCuts.Add(s.BeginTime)
          If s.EndTime < dtmDayEnd Then lstCuts.Add(s.EndTime)
        End If
      Next s

      ' The piece being built, added when the next piece differs.
      Dim oCategory As Cht7DayDataCategory = Nothing
      Dim lstBase As List(Of MEvSessionDataPoint) = Nothing
      Dim dtmPieceBegin As DateTime
      Dim dtmPieceEnd As DateTime
      Dim dtmCut As DateTime = Nothing
      Dim blnFirst As Boolean = True
      For Each dtmNext As DateTime In lstCuts
        If blnFirst Then
          blnFirst = False
        Else
          Dim lstActive As New List(Of MEvSessionDataPoint)
          Dim lstIdle As New List(Of MEvSessionDataPoint)
          For Each s As SessionSpan In lstSpans
            If s.BeginTime <= dtmCut AndAlso dtmNext <= s.EndTime Then
              If s.IsIdle Then lstIdle.Add(s.Point) Else lstActive.Add(s.Point)
            End If
          Next s
          Dim c As Cht7DayDataCategory = MyBase.Categories.StandardMissingValue
          If 0 < lstActive.Count Then
            c = lstActive(0).Category
            If 1 < lstActive.Count AndAlso oCombined IsNot Nothing Then c = oCombined
          ElseIf 0 < lstIdle.Count Then
            ' An idle piece holds no record: the record's utilization role is that of its session,
            ' and GetSummaryElapsedTimeType would type the idle time by it.
            c = lstIdle(0).Category
          End If
          If lstBase IsNot Nothing AndAlso c Is oCategory AndAlso (lstActive.SequenceEqual(lstBase) OrElse _
             (lstActive.Count = 1 AndAlso lstBase.Count = 1 AndAlso lstBase(0).TryConsolidate(lstActive(0)))) Then
            dtmPieceEnd = dtmNext
          Else
            If lstBase IsNot Nothing Then AddPiece(dp7DDP, dtmUpdateTime, dtmPieceBegin, dtmPieceEnd, oCategory, lstBase)
            oCategory = c
            lstBase = lstActive
            dtmPieceBegin = dtmCut
            dtmPieceEnd = dtmNext
          End If
        End If
        dtmCut = dtmNext
      Next dtmNext
      If lstBase IsNot Nothing Then AddPiece(dp7DDP, dtmUpdateTime, dtmPieceBegin, dtmPieceEnd, oCategory, lstBase)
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

  Private Sub AddPiece(ByVal dp7DDP As Cht7DayDataPoints, ByVal dtmUpdateTime As DateTime, ByVal dtmBegin As DateTime, ByVal dtmEnd As DateTime, ByVal oCategory As Cht7DayDataCategory, ByVal lstBase As List(Of MEvSessionDataPoint))
    Dim t As Cht7DayDataCategory.Times
    Dim bdps As New ChtDataPoints
    t.Init(dtmBegin, dtmEnd, MyBase.Style)
    For Each p As MEvSessionDataPoint In lstBase
      bdps.Add(p)
    Next p
    dp7DDP.Add(dtmUpdateTime, t.DisplayedStartTime, t.EndTime, t.DisplayedDuration, oCategory, bdps)
  End Sub

End Class
