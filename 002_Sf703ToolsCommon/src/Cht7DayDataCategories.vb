' Holds the category definitions for a 7-day chart as a list and keeps lookups by category number
' alongside it. The three public Add methods funnel into AddCategory, which rejects out-of-range
' or repeated numbers and classes each category as a data or no-data colour type. It numbers each
' category within that type in insertion order and records the first standard missing-value
' category. The no-data display rule is fixed at construction and passed to every category
' created.
Option Explicit On
Option Strict On
Option Infer Off


Public Class Cht7DayDataCategories
    Inherits List(Of Cht7DayDataCategory)

#Region "Data Members"
    ''' <summary>
    ''' Keyed by category Number and used to reject duplicates. The two colour-type dictionaries
    ''' below are also keyed by Number, and their Count supplies the next ordinal for that type.
    ''' </summary>
    Private m_DictionaryByNumber As New Dictionary(Of Integer, Cht7DayDataCategory)
    ''' <summary>
    ''' A value of -1 means no category has been added yet, since 0 is a valid number.
    ''' </summary>
    Private m_intHighestNumber As Integer = -1

    Private m_DictionaryByNoDataColorOrdinal As New Dictionary(Of Integer, Cht7DayDataCategory)
    Private m_intHighestNoDataColorOrdinal As Integer = -1

    Private m_DictionaryByDataColorOrdinal As New Dictionary(Of Integer, Cht7DayDataCategory)
    Private m_intHighestDataColorOrdinal As Integer = -1

    Private m_StandardMissingValue As Cht7DayDataCategory = Nothing
    Private m_enmDisplayNoDataRule As Cht7DayDataCategory.EDisplayNoDataRule = Cht7DayDataCategory.EDisplayNoDataRule.NamedCategory
#End Region 'Data Members

    ''' <summary>
    ''' Private, so every instance gets its DisplayNoDataRule from the public constructor.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(enmDisplayNoDataRule As Cht7DayDataCategory.EDisplayNoDataRule)
        DisplayNoDataRule = enmDisplayNoDataRule
    End Sub

    Public Sub AddCategorySession(intNumber As Integer, _
                                  strName As String, _
                                  enmStandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule, _
                                  enmShowAssociatedDataRule As Cht7DayDataCategory.EShowAssociatedDataRule, _
                                  enmSessionSeriesCategoryId As MEvDataPoints.ESeriesCategory, _
                                  enmCombined As MEvDataPoints.ESeriesSubCategoryCombined, _
                                  enmActive As MEvDataPoints.ESeriesSubcategoryActive, _
                                  oDI As MEvDataItem)

        AddCategory(intNumber, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, Cht7DayDataCategory.ECategoryType.Session, enmSessionSeriesCategoryId, enmCombined, enmActive, oDI)
    End Sub

    Public Sub AddCategoryOther(intNumber As Integer, _
                                strName As String, _
                                enmStandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule, _
                                enmShowAssociatedDataRule As Cht7DayDataCategory.EShowAssociatedDataRule)

        ' Other categories take fixed placeholder series values and no data item; AddCategory
        ' always gives them the data colour type.
        AddCategory(intNumber, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, Cht7DayDataCategory.ECategoryType.Other, MEvDataPoints.ESeriesCategory.NoData, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
    End Sub

    Public Sub AddCategoryState(intNumber As Integer, _
                                strName As String, _
                                enmStandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule, _
                                enmShowAssociatedDataRule As Cht7DayDataCategory.EShowAssociatedDataRule, _
                                enmCategory As MEvDataPoints.ESeriesCategory)

        ' State categories carry a series category, which decides their colour type, but no
        ' combined, active or data-item details.
        AddCategory(intNumber, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, Cht7DayDataCategory.ECategoryType.State, enmCategory, MEvDataPoints.ESeriesSubCategoryCombined.None, MEvDataPoints.ESeriesSubcategoryActive.NoIdentifierA1, Nothing)
    End Sub


    Private Sub AddCategory(intNumber As Integer, _
                            strName As String, _
                            enmStandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule, _
                            enmShowAssociatedDataRule As Cht7DayDataCategory.EShowAssociatedDataRule, _
                            enmCategoryType As Cht7DayDataCategory.ECategoryType, _
                            enmSessionSeriesCategoryId As MEvDataPoints.ESeriesCategory, _
                            enmCombined As MEvDataPoints.ESeriesSubCategoryCombined, _
                            enmActive As MEvDataPoints.ESeriesSubcategoryActive, _
                            oDI As MEvDataItem)

        Dim enmSCT As Cht7DayDataCategory.ESeriesColorType
        Dim intOrdinal As Integer
        Dim rC As Cht7DayDataCategory

        ' Numbers below 0 or above CategoryMax, and numbers already present, are dropped silently,
        ' so the first definition of a number wins.
        If intNumber < 0 OrElse intNumber > Cht7DayDataCategory.CategoryMax Then
            Return
        ElseIf m_DictionaryByNumber.ContainsKey(intNumber) Then
            Return
        End If

        ' Example: a Session or State category with SessionPeriodValidDataStarts becomes Data, one
        ' with any other series category stays NoData, and an Other category is always Data.
        enmSCT = Cht7DayDataCategory.ESeriesColorType.NoData

        Select Case enmCategoryType
            Case Cht7DayDataCategory.ECategoryType.Session, _
                 Cht7DayDataCategory.ECategoryType.State
                Select Case enmSessionSeriesCategoryId
                    Case MEvDataPoints.ESeriesCategory.SessionPeriodValidDataStarts, _
                         MEvDataPoints.ESeriesCategory.SessionPeriodDataPointMissing

                        enmSCT = Cht7DayDataCategory.ESeriesColorType.Data
                    Case Else

                End Select

            Case Cht7DayDataCategory.ECategoryType.Other
                enmSCT = Cht7DayDataCategory.ESeriesColorType.Data

            Case Else

        End Select

        intOrdinal = 0
        rC = Nothing

        Select Case enmSCT
            Case Cht7DayDataCategory.ESeriesColorType.Data
                ' The ordinal is the count of that type before adding, so data categories get 0,
                ' 1, 2 and so on, while no-data categories count separately from 0.
                intOrdinal = m_DictionaryByDataColorOrdinal.Count
                rC = Cht7DayDataCategory.CreateData(intNumber, intOrdinal, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, DisplayNoDataRule, enmCategoryType, enmSessionSeriesCategoryId, enmCombined, enmActive, oDI)

            Case Cht7DayDataCategory.ESeriesColorType.NoData
                intOrdinal = m_DictionaryByNoDataColorOrdinal.Count
                rC = Cht7DayDataCategory.CreateNoData(intNumber, intOrdinal, strName, enmStandardMissingValueRule, enmShowAssociatedDataRule, DisplayNoDataRule, enmCategoryType, enmSessionSeriesCategoryId)

            Case Else
                Return
        End Select

        If Not rC Is Nothing Then
            Select Case enmStandardMissingValueRule
                Case Cht7DayDataCategory.EStandardMissingValueRule.IsStandardValue
                    ' Only the first category flagged IsStandardValue becomes the standard missing
                    ' value, and the StandardMissingValue setter also ignores later assignments.
                    If StandardMissingValue Is Nothing Then
                        StandardMissingValue = rC
                    Else
                        enmStandardMissingValueRule = Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue
                    End If

            End Select

            m_DictionaryByNumber.Add(rC.Number, rC)

            Select Case enmSCT
                Case Cht7DayDataCategory.ESeriesColorType.Data
                    m_DictionaryByDataColorOrdinal.Add(rC.Number, rC)

                Case Cht7DayDataCategory.ESeriesColorType.NoData
                    m_DictionaryByNoDataColorOrdinal.Add(rC.Number, rC)
            End Select

            Add(rC)

            If HighestNumber < intNumber Then
                HighestNumber = intNumber
            End If
        End If
    End Sub

#Region "Properties"
    Public Property HighestNumber As Integer
        Get
            Return m_intHighestNumber
        End Get
        Private Set(value As Integer)
            m_intHighestNumber = value
        End Set
    End Property

    Public Property StandardMissingValue As Cht7DayDataCategory
        Get
            Return m_StandardMissingValue
        End Get
        Private Set(value As Cht7DayDataCategory)
            If m_StandardMissingValue Is Nothing Then
                m_StandardMissingValue = value
            End If
        End Set
    End Property

    Public Property DisplayNoDataRule As Cht7DayDataCategory.EDisplayNoDataRule
        Get
            Return m_enmDisplayNoDataRule
        End Get
        Private Set(value As Cht7DayDataCategory.EDisplayNoDataRule)
            m_enmDisplayNoDataRule = value
        End Set
    End Property
#End Region 'Properties

    ''' <summary>
    ''' Linear search of the list for an entry with the same Number. Returns this collection's own
    ''' instance rather than rc, or Nothing when rc is Nothing or no number matches.
    ''' </summary>
    Public Function FindMatch(rc As Cht7DayDataCategory) As Cht7DayDataCategory
        If rc Is Nothing Then
            Return Nothing
        End If

        For Each b As Cht7DayDataCategory In Me
            If b.Number = rc.Number Then ' pure number comparison
                Return b
            End If
        Next b

        Return Nothing
    End Function
End Class
