Imports System.Collections.ObjectModel

''' <summary>
''' Base for one chart data point: it wraps a record and its shift, and may carry a category. The
''' record and shift are set only by the constructors, so derived classes must supply both.
''' </summary>
Public MustInherit Class ChtDataPoint
    ' Keep a collection of ChtByDaysDatePoint objects referencing this point, so that we can consolidate their points.
    Private m_MyByDaysDataPoints As New List(Of ChtByDaysDataPoint)
    Private m_DataRecord As ChtDataRecord = Nothing

    ' Provide a way not to construct a data point.
    Private Sub New()
    End Sub

    ' Construct with all the information we'd need to know about the data point.
    Protected Sub New(ByVal r As ChtDataRecord, ByVal oShift As MEvShift)
        ' Default to not being categorized. Derived classes will change it if needed.
        DataRecord = r
        Shift = oShift
    End Sub

    ' Expose what we know about this point. These members do not change via this object. 
    Public Property DataRecord() As ChtDataRecord
        Get
            Return m_DataRecord
        End Get
        Private Set(value As ChtDataRecord)
            m_DataRecord = value
        End Set
    End Property

    Private _Shift As MEvShift = Nothing
    ''' <summary>
    ''' Shift associated with this data point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Shift() As MEvShift
        Get
            Return _Shift
        End Get
        Private Set(ByVal value As MEvShift)
            _Shift = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same mutable list every time, not a copy. Changes made through it are seen by
    ''' this point.
    ''' </summary>
    Public ReadOnly Property MyByDaysDataPoints() As List(Of ChtByDaysDataPoint)
        Get
            Return m_MyByDaysDataPoints
        End Get
    End Property

#Region "Categorizing"
    '
    ' When we add this parted data point into a specific list (aggregate),
    ' then we need to categorize it. This results in a new data point
    ' that has been categorized and it is in effect pointing to this 
    ' original data point. 
    '
    ' Note that there should be no further searching on this newly
    ' pointed data point. The DataRecord via its MEvKey will point
    ' back to the original data point.

    ' Construct a data point that has already been categorized.
    Protected Sub New(ByVal r As ChtDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
        DataRecord = r
        Shift = oShift
        Category = c
    End Sub

    ''' <summary>
    ''' Create a new data point that is a copy of this one
    ''' </summary>
    ''' <param name="c"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function CreateCategorized(ByVal c As Cht7DayDataCategory) As ChtDataPoint

    ''' <summary>
    ''' Get the category of this data point, possibly referencing a set of allowed categories.
    ''' </summary>
    ''' <param name="categories"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetCategory(ByVal categories As Cht7DayDataCategories) As Cht7DayDataCategory

    ''' <summary>
    ''' Get the category of this data point, possibly referencing an existing data point and a set of allowed categories.
    ''' </summary>
    ''' <param name="categories"></param>
    ''' <param name="dpReference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetCategory(ByVal categories As Cht7DayDataCategories, ByVal dpReference As ChtDataPoint) As Cht7DayDataCategory

    Private _category As Cht7DayDataCategory
    ''' <summary>
    ''' Categorization of a portion of data (e.g., production part, operator break, etc.).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Category() As Cht7DayDataCategory
        Get
            Return _category
        End Get
        Private Set(ByVal value As Cht7DayDataCategory)
            _category = value
        End Set
    End Property

    Public MustOverride ReadOnly Property TransferSucceeded() As Boolean

    Public MustOverride ReadOnly Property TransferFailed() As Boolean


    ''' <summary>
    ''' Create a data point that is identical to this one in every way,
    ''' except that it has been categorized. This data point would still
    ''' reference the same underlying data point and be pointed to by
    ''' that data point, but it would be the only one so pointed to with
    ''' the given category.
    ''' </summary>
    ''' <param name="categories"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToCategorized(ByVal categories As Cht7DayDataCategories) As ChtDataPoint
        ' Given a collection of allowed categories (individual dates or shifts of a schedule), 
        ' assign a category and make a new data point.
        Dim c As Cht7DayDataCategory = GetCategory(categories)

        If ValidateToCategorized(c) Then
            Return CreateCategorized(c)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Create a data point that is identical to this one in every way, except
    ''' that it has been categorized. This data point would still reference
    ''' the same underlying data point and be pointed to by that data point, but 
    ''' it would be the only one so pointed to with the given category.
    ''' In addition, the category should not be chosen randomly from among 
    ''' the possible categories; rather it should match some other 
    ''' previously determined category.
    ''' </summary>
    ''' <param name="categories"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToCategorized(ByVal categories As Cht7DayDataCategories, ByVal dpReference As ChtDataPoint) As ChtDataPoint
        ' Given a collection of allowed categories (individual dates or shifts of a schedule), assign a category and make a new data point.
        Dim c As Cht7DayDataCategory = GetCategory(categories, dpReference)

        If ValidateToCategorized(c) Then
            Return CreateCategorized(c)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Guard shared by both ToCategorized overloads. It throws ArgumentNullException for a missing
    ''' category and InvalidOperationException for a point that is already categorized.
    ''' </summary>
    Protected Function ValidateToCategorized(ByVal newCategory As Cht7DayDataCategory) As Boolean
        If newCategory Is Nothing Then
            Throw New ArgumentNullException("newCategory")
        End If
        If Not Category Is Nothing Then
            Throw New InvalidOperationException("Already categorized, cannot categorize again")
        End If
        Return True
    End Function
#End Region
    ''' <summary>
    ''' Attempt to consolidate with the other given data point. Return true if
    ''' successfull, false if not (the data points are not the same except time). 
    ''' <param name="dp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' </summary>
    Public MustOverride Function TryConsolidate(ByVal dp As ChtDataPoint) As Boolean

    Public MustOverride ReadOnly Property IsConsolidated() As Boolean
    Public MustOverride ReadOnly Property ConsolidatedPoints() As ReadOnlyCollection(Of ChtDataPoint)

    Public MustOverride Function MakeFormatContext() As ChtDataRecord.FormatContext
End Class
