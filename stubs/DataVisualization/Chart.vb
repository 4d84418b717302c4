' Stand-in for the chart control System.Windows.Forms.DataVisualization.Charting.Chart.
' Mono's System.Windows.Forms.DataVisualization is unimplemented (SeriesCollection.Add throws
' NotImplementedException) and no package registry serves another, so the parts reference this
' project instead. It holds only the members that the parts call. Everything that is set is kept so
' that a caller can read it back; nothing is drawn.

''' <summary>
''' The chart control: chart areas, series and legends. It draws nothing.
''' </summary>
Public Class Chart
    Inherits System.Windows.Forms.Control

    Public ReadOnly Property ChartAreas As New ChartNamedElementCollection(Of ChartArea)
    Public ReadOnly Property Series As New ChartNamedElementCollection(Of Series)
    Public ReadOnly Property Legends As New ChartNamedElementCollection(Of Legend)
End Class

''' <summary>
''' A chart element that is found by its name.
''' </summary>
Public MustInherit Class ChartNamedElement
    Public Property Name As String = ""
End Class

''' <summary>
''' Chart elements by position or by name. As in the chart control, a name may be used only once,
''' and looking up a missing name throws.
''' </summary>
Public Class ChartNamedElementCollection(Of T As {ChartNamedElement, New})
    Inherits Collection(Of T)

    Public Overloads Function Add(ByVal name As String) As T
        Dim item As New T()
        item.Name = name
        Me.Add(item)
        Return item
    End Function

    Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
        Get
            For Each element As T In Me
                If element.Name = name Then Return element
            Next
            Throw New ArgumentException("A chart element with the name '" & name & "' could not be found.")
        End Get
    End Property

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        For Each element As T In Me
            If item.Name <> "" AndAlso element.Name = item.Name Then
                Throw New ArgumentException("A chart element with the name '" & item.Name & "' already exists.")
            End If
        Next
        MyBase.InsertItem(index, item)
    End Sub
End Class

#Region " Chart area, axes and cursor "
Public Class ChartArea
    Inherits ChartNamedElement

    Public ReadOnly Property AxisX As New Axis
    Public ReadOnly Property AxisY As New Axis
    Public ReadOnly Property CursorY As New Cursor
End Class

Public Class Axis
    Public ReadOnly Property ScrollBar As New AxisScrollBar
    Public ReadOnly Property MajorGrid As New Grid
    Public ReadOnly Property LabelStyle As New LabelStyle
    Public ReadOnly Property ScaleView As New AxisScaleView
    Public Property LabelAutoFitStyle As LabelAutoFitStyles
    Public Property IsLabelAutoFit As Boolean = True
    Public Property IntervalAutoMode As IntervalAutoMode
    Public Property IntervalType As DateTimeIntervalType
    Public Property Interval As Double
    Public Property Maximum As Double = Double.NaN
End Class

Public Class AxisScrollBar
    Public Property Size As Double
    Public Property ButtonStyle As ScrollBarButtonStyles
    Public Property IsPositionedInside As Boolean = True
End Class

Public Class AxisScaleView
    Public Property Zoomable As Boolean = True
    Public Property MinSize As Double = Double.NaN
    Public Property MinSizeType As DateTimeIntervalType
    Public Property SmallScrollSize As Double = Double.NaN
    Public Property SmallScrollSizeType As DateTimeIntervalType
End Class

Public Class Grid
    Public Property IntervalType As DateTimeIntervalType
    Public Property Interval As Double
End Class

Public Class LabelStyle
    Public Property Format As String = ""
End Class

Public Class Cursor
    Public Property AutoScroll As Boolean = True
    Public Property IsUserEnabled As Boolean
    Public Property IsUserSelectionEnabled As Boolean
    Public Property IntervalType As DateTimeIntervalType
    Public Property Interval As Double = 1
End Class
#End Region

#Region " Series and data points "
Public Class Series
    Inherits ChartNamedElement

    Public Property ChartType As SeriesChartType
    Public Property YValueType As ChartValueType
    Public Property IsVisibleInLegend As Boolean = True
    Public Property IsValueShownAsLabel As Boolean
    Public ReadOnly Property Points As New DataPointCollection
End Class

Public Class DataPointCollection
    Inherits Collection(Of DataPoint)

    ''' <summary>
    ''' Adds a point and returns its index. As in the chart control, dates become OLE Automation
    ''' dates and a string X value becomes the point's axis label (its XValue stays 0).
    ''' </summary>
    Public Function AddXY(ByVal xValue As Object, ByVal ParamArray yValue As Object()) As Integer
        Dim dp As New DataPoint
        If TypeOf xValue Is String Then
            dp.AxisLabel = CStr(xValue)
        Else
            dp.XValue = ToDouble(xValue)
        End If
        dp.YValues = Array.ConvertAll(yValue, AddressOf ToDouble)
        Me.Add(dp)
        Return Me.Count - 1
    End Function

    Private Shared Function ToDouble(ByVal value As Object) As Double
        If TypeOf value Is Date Then Return CDate(value).ToOADate()
        Return Convert.ToDouble(value)
    End Function
End Class

Public Class DataPoint
    Public Property XValue As Double
    Public Property YValues As Double() = {}
    Public Property Tag As Object
    Public Property Color As Color = Color.Empty
    Public Property BackHatchStyle As ChartHatchStyle
    Public Property ToolTip As String = ""
    Public Property AxisLabel As String = ""
    Public Property IsValueShownAsLabel As Boolean
End Class
#End Region

#Region " Legends "
Public Class Legend
    Inherits ChartNamedElement

    Public ReadOnly Property CustomItems As New LegendItemsCollection
End Class

Public Class LegendItemsCollection
    Inherits Collection(Of LegendItem)

    ''' <summary>Adds an item with this colour and text and returns its index.</summary>
    Public Overloads Function Add(ByVal color As Color, ByVal text As String) As Integer
        Me.Add(New LegendItem With {.Color = color, .Name = text})
        Return Me.Count - 1
    End Function
End Class

Public Class LegendItem
    Public Property Name As String = ""
    Public Property Color As Color = Color.Empty
    Public Property BackHatchStyle As ChartHatchStyle
End Class
#End Region

#Region " Enums "
Public Enum SeriesChartType
    StackedBar
    StackedBar100
    StackedColumn
    StackedColumn100
    Pie
End Enum

Public Enum ChartValueType
    Auto
    Time
End Enum

Public Enum ChartHatchStyle
    None
End Enum

Public Enum DateTimeIntervalType
    Auto
    Hours
    Minutes
End Enum

Public Enum IntervalAutoMode
    FixedCount
End Enum

<Flags()> Public Enum LabelAutoFitStyles
    None = 0
    IncreaseFont = 1
    DecreaseFont = 2
    StaggeredLabels = 4
    WordWrap = 64
End Enum

Public Enum ScrollBarButtonStyles
    None
    All = 3
End Enum
#End Region
