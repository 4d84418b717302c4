Option Explicit On
Option Strict On
Option Infer Off

Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' One chart category: its number (the state value, or the position in the set for sessions and
''' file transfers), its name, and the colour taken by ordinal from the data or the no-data
''' palette. Instances come only from CreateData and CreateNoData, called by
''' Cht7DayDataCategories.
''' </summary>
Public Class Cht7DayDataCategory

#Region "Enumerations"
    Public Enum EStandardMissingValueRule
        NotStandardValue
        IsStandardValue
    End Enum

    Public Enum EShowAssociatedDataRule
        DoesNotShow
        Shows
    End Enum

    ''' <summary>
    ''' EmptySpace draws the standard missing value transparent; NamedCategory gives it a colour
    ''' like any other category.
    ''' </summary>
    Public Enum EDisplayNoDataRule
        NamedCategory
        EmptySpace
    End Enum

    Public Enum ECategoryType
        Session
        State
        Other
    End Enum

    Public Enum ESeriesColorType
        Data
        NoData
    End Enum

    Public Enum ESessionSeriesCategoryId
        [Operator]
        Shift
        Maintenance
        Setup
        ManualStateChange
        ProductionAndUnscheduledDowntime
        UnscheduledDowntime
    End Enum
#End Region

    ''' <summary>
    ''' Highest category number accepted by Cht7DayDataCategories.
    ''' </summary>
    Public Const CategoryMax As Integer = 255

    ' Colours by ordinal; the ordinals of each colour type count from 0 in the order added.
    Private Shared ReadOnly m_aDataColors() As Color = {Color.ForestGreen, Color.RoyalBlue, Color.DarkOrange, Color.MediumPurple, Color.Crimson, Color.DarkCyan, Color.Sienna, Color.OliveDrab}
    Private Shared ReadOnly m_aNoDataColors() As Color = {Color.Silver, Color.Gold, Color.LimeGreen, Color.OrangeRed, Color.DodgerBlue, Color.Orchid, Color.Khaki, Color.Teal, Color.Salmon, Color.SlateBlue}

#Region "Times"
    ''' <summary>
    ''' One span of a day bar. The displayed duration counts only the time inside the shift of the
    ''' current filter; without a shift it is the whole span (negative when the end comes first).
    ''' </summary>
    Public Structure Times
        Private m_dtmDisplayedStartTime As Date
        Private m_dtmEndTime As Date
        Private m_tsDisplayedDuration As TimeSpan

        Public Sub Init(ByVal dtmBegin As Date, ByVal dtmEnd As Date, ByVal enmStyleId As MEvDataPoints.StyleId)
            Dim oShift As MEvShift = Nothing
            m_dtmDisplayedStartTime = dtmBegin
            m_dtmEndTime = dtmEnd
            If Utility.Parameters IsNot Nothing AndAlso Utility.Parameters.Filter IsNot Nothing Then
                oShift = Utility.Parameters.Filter.GetShift
            End If
            If oShift Is Nothing OrElse Not oShift.Enabled Then
                m_tsDisplayedDuration = dtmEnd.Subtract(dtmBegin)
            Else
                m_tsDisplayedDuration = oShift.InShiftTime(dtmBegin, dtmEnd)
            End If
        End Sub

        Public ReadOnly Property DisplayedStartTime As Date
            Get
                Return m_dtmDisplayedStartTime
            End Get
        End Property

        Public ReadOnly Property EndTime As Date
            Get
                Return m_dtmEndTime
            End Get
        End Property

        Public ReadOnly Property DisplayedDuration As TimeSpan
            Get
                Return m_tsDisplayedDuration
            End Get
        End Property
    End Structure
#End Region

#Region "Construction"
    Private Sub New()
    End Sub

    Private Shared m_Empty As Cht7DayDataCategory = Nothing
    ''' <summary>
    ''' The category of the padding points: number -1, so it matches no category of a set, and
    ''' transparent.
    ''' </summary>
    Public Shared ReadOnly Property Empty As Cht7DayDataCategory
        Get
            If m_Empty Is Nothing Then
                m_Empty = New Cht7DayDataCategory
                m_Empty.Number = -1
                m_Empty.CategoryType = ECategoryType.Other
                m_Empty.DisplayColor = Color.Transparent
            End If
            Return m_Empty
        End Get
    End Property

    Public Shared Function CreateData(ByVal intNumber As Integer, _
                                      ByVal intOrdinal As Integer, _
                                      ByVal strName As String, _
                                      ByVal enmStandardMissingValueRule As EStandardMissingValueRule, _
                                      ByVal enmShowAssociatedDataRule As EShowAssociatedDataRule, _
                                      ByVal enmDisplayNoDataRule As EDisplayNoDataRule, _
                                      ByVal enmCategoryType As ECategoryType, _
                                      ByVal enmSessionSeriesCategoryId As MEvDataPoints.ESeriesCategory, _
                                      ByVal enmCombined As MEvDataPoints.ESeriesSubCategoryCombined, _
                                      ByVal enmActive As MEvDataPoints.ESeriesSubcategoryActive, _
                                      ByVal oDI As MEvDataItem) As Cht7DayDataCategory
        Dim c As Cht7DayDataCategory = Create(intNumber, intOrdinal, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, enmDisplayNoDataRule, enmCategoryType, enmSessionSeriesCategoryId, m_aDataColors)
        c.SubcategoryActive = enmActive
        c.SessionDataItem = oDI
        Return c
    End Function

    Public Shared Function CreateNoData(ByVal intNumber As Integer, _
                                        ByVal intOrdinal As Integer, _
                                        ByVal strName As String, _
                                        ByVal enmStandardMissingValueRule As EStandardMissingValueRule, _
                                        ByVal enmShowAssociatedDataRule As EShowAssociatedDataRule, _
                                        ByVal enmDisplayNoDataRule As EDisplayNoDataRule, _
                                        ByVal enmCategoryType As ECategoryType, _
                                        ByVal enmSessionSeriesCategoryId As MEvDataPoints.ESeriesCategory) As Cht7DayDataCategory
        Return Create(intNumber, intOrdinal, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, enmDisplayNoDataRule, enmCategoryType, enmSessionSeriesCategoryId, m_aNoDataColors)
    End Function

    Private Shared Function Create(ByVal intNumber As Integer, ByVal intOrdinal As Integer, ByVal strName As String, _
                                   ByVal enmStandardMissingValueRule As EStandardMissingValueRule, _
                                   ByVal enmShowAssociatedDataRule As EShowAssociatedDataRule, _
                                   ByVal enmDisplayNoDataRule As EDisplayNoDataRule, _
                                   ByVal enmCategoryType As ECategoryType, _
                                   ByVal enmSessionSeriesCategoryId As MEvDataPoints.ESeriesCategory, _
                                   ByVal aPalette() As Color) As Cht7DayDataCategory
        Dim c As New Cht7DayDataCategory
        c.Number = intNumber
        c.Name = strName
        c.ShowAssociatedDataRule = enmShowAssociatedDataRule
        c.CategoryType = enmCategoryType
        c.SessionSeriesCategoryId = enmSessionSeriesCategoryId
        If enmDisplayNoDataRule = EDisplayNoDataRule.EmptySpace AndAlso enmStandardMissingValueRule = EStandardMissingValueRule.IsStandardValue Then
            c.DisplayColor = Color.Transparent
        Else
            c.DisplayColor = aPalette(intOrdinal Mod aPalette.Length)
        End If
        Return c
    End Function
#End Region

#Region "Properties"
    Public Property Number As Integer
    Public Property Name As String = ""
    Public Property CategoryType As ECategoryType
    Public Property ShowAssociatedDataRule As EShowAssociatedDataRule
    Public Property SessionSeriesCategoryId As MEvDataPoints.ESeriesCategory
    Public Property SubcategoryActive As MEvDataPoints.ESeriesSubcategoryActive
    Public Property SessionDataItem As MEvDataItem
    Public Property DisplayColor As Color
    Public Property HatchStyle As ChartHatchStyle = ChartHatchStyle.None

    ''' <summary>
    ''' Read and set by the chart run: a category hidden when it has no points stays out of the
    ''' legend unless a point of it was drawn.
    ''' </summary>
    Public Property HideWhenHasNoPoints As Boolean
    Public Property HasPoints As Boolean

    ''' <summary>
    ''' Set by the ProductionException series and the three exception subcategories of an
    ''' active session.
    ''' </summary>
    Public ReadOnly Property IsException As Boolean
        Get
            Select Case SubcategoryActive
                Case MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierException, _
                     MEvDataPoints.ESeriesSubcategoryActive.MatchingIdentifierException, _
                     MEvDataPoints.ESeriesSubcategoryActive.OtherIdentifierException
                    Return True
            End Select
            Return SessionSeriesCategoryId = MEvDataPoints.ESeriesCategory.ProductionException
        End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
