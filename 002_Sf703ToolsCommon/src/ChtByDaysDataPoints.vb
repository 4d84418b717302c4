' Holds the ordered bars for one day offset of a by-days chart, together with that day's begin and
' end time, shift and data class. Subclasses supply the bar identifier, visibility and point
' classification, and they react through OnListChanged each time Append adds a bar.
Option Infer Off
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports Sf703ToolsCommon.ChtByDaysDataPoint

Public MustInherit Class ChtByDaysDataPoints
  Public MustOverride ReadOnly Property BarIdentifier As Object

  Protected MustOverride Sub OnListChanged()

  Public MustOverride ReadOnly Property IsBarVisible As Boolean

#Region "Interface - Properties"
  ''' <summary>
  ''' Returns a read-only wrapper over the live list, so later appends show through it.
  ''' </summary>
  Public Overridable ReadOnly Property Points As ReadOnlyCollection(Of ChtByDaysDataPoint)
    Get
      Return _Points.AsReadOnly()
    End Get
  End Property

  Public MustOverride ReadOnly Property HasExceptionPoints As Boolean

  Public MustOverride ReadOnly Property HasNormalPoints As Boolean

#End Region


#Region "Private Fields"
  Private _Points As New List(Of ChtByDaysDataPoint)

#End Region

  ''' <summary>
  ''' Nothing is refused. If the add or the subclass's OnListChanged throws, the exception is
  ''' swallowed and Nothing is returned, although the bar may already be in the list.
  ''' </summary>
  Public Function Append(p As ChtByDaysDataPoint) As ChtByDaysDataPoint
    If p Is Nothing Then Return Nothing 'Failed attempt.

    Try
      _Points.Add(p)
      OnListChanged()
      Return p 'Successful attempt.

    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Private Sub New()
  End Sub

  Protected Sub New(enmDataClass As EDataClass, intOffset As Integer, dtmBegin As Date, dtmEnd As Date, oShift As MEvShift)
    Me.DataClass = enmDataClass

    Me.Offset = intOffset
    Me.BeginTime = dtmBegin
    Me.EndTime = dtmEnd
    Me.Shift = oShift
  End Sub

#Region "Offset Property"
  ''' <summary>
  ''' Starts at -1, which IsValid rejects until the constructor sets a real offset.
  ''' </summary>
  Private m_intOffset As Integer = -1

  ''' <summary>
  ''' Offset in days from beginning of data range / data points.
  ''' </summary>
  ''' <remarks></remarks>
  Public Property Offset As Integer
    Get
      Return m_intOffset
    End Get
    Private Set(value As Integer)
      m_intOffset = value
    End Set
  End Property
#End Region

  Private m_dtmBeginTime As Date = Date.Today
  Private m_dtmEndTime As Date = Date.Today.AddDays(1)
  Private m_enmDataClass As EDataClass = EDataClass.MachineEvent
  Private _Shift As MEvShift = MEvShift.CreateNoShift()

  Public Property BeginTime As Date
    Get
      Return m_dtmBeginTime
    End Get
    Private Set(value As Date)
      m_dtmBeginTime = value
    End Set
  End Property

  Public Property EndTime As Date
    Get
      Return m_dtmEndTime
    End Get
    Private Set(value As Date)
      m_dtmEndTime = value
    End Set
  End Property

  Public Property DataClass As EDataClass
    Get
      Return m_enmDataClass
    End Get
    Private Set(value As EDataClass)
      m_enmDataClass = value
    End Set
  End Property

  ''' <summary>
  ''' Valid only with a non-negative offset and a begin time strictly before the end time.
  ''' </summary>
  Public ReadOnly Property IsValid As Boolean
    Get
      Return (0 <= Me.Offset AndAlso Me.BeginTime < Me.EndTime)
    End Get
  End Property

  Public Property Shift As MEvShift
    Get
      Return _Shift
    End Get
    Private Set(value As MEvShift)
      ' Nothing is replaced by a no-shift object, so Shift never returns Nothing.
      If value Is Nothing Then
        _Shift = MEvShift.CreateNoShift()
      Else
        _Shift = value
      End If
    End Set
  End Property

End Class
