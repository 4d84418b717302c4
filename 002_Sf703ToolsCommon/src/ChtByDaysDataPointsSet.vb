' Groups the per-day bar lists of one chart with the categories, style, time range and shift they
' were built for. The range and shift are set once by a subclass constructor. GetSummaryText
' passes them to the summary-times calculation, which builds the day summary text from all the
' lists.
Option Strict On
Option Explicit On
Option Infer Off

Imports Sf703ToolsCommon.ChtByDaysDataPoint

Public MustInherit Class ChtByDaysDataPointsSet
#Region " Base Data Set Enumerators "
  ''' <summary>
  ''' Names the four chart layouts a set can be built for.
  ''' </summary>
  Public Enum EChtByDaysDataPointsSetTypeId
    By7DaysOneMachine
    By1DaySummaryNMachines
    By1DayDetailsOneMachine
    By7DaysDetailsOneMachine
  End Enum
#End Region

#Region "Interface - Properties"
  Private _categories As Cht7DayDataCategories = Nothing

  Public Property Categories As Cht7DayDataCategories
    Get
      Return _categories
    End Get
    Private Set(value As Cht7DayDataCategories)
      _categories = value
    End Set
  End Property

  Private _style As MEvDataPoints.StyleId = MEvDataPoints.StyleId.SevenDay

  Public Property Style As MEvDataPoints.StyleId
    Get
      Return _style
    End Get
    Private Set(value As MEvDataPoints.StyleId)
      _style = value
    End Set
  End Property
#End Region

    ''' <summary>
    ''' Public and mutable: callers fill it, and GetSummaryText reads whatever it holds at the time
    ''' of the call.
    ''' </summary>
    Public DataPointsSet As New List(Of ChtByDaysDataPoints)

    Private _BeginTime As Date = #12:00:00 AM#
    Private _EndTime As Date = #12:00:00 AM#
    Private _Shift As MEvShift = MEvShift.CreateNoShift()

    Private Sub New()
    End Sub

    Protected Sub New(oCategories As Cht7DayDataCategories, _
                      styleId As MEvDataPoints.StyleId, _
                      dtmBegin As Date, _
                      dtmEnd As Date, _
                      oShift As MEvShift)
        Categories = oCategories
        Style = styleId

        BeginTime = dtmBegin
        EndTime = dtmEnd
        Shift = oShift
    End Sub

    Public Property BeginTime As Date
        Get
            Return _BeginTime
        End Get
        Private Set(value As Date)
            _BeginTime = value
        End Set
    End Property

    Public Property EndTime As Date
        Get
            Return _EndTime
        End Get
        Private Set(value As Date)
            _EndTime = value
        End Set
    End Property

    Public Property Shift As MEvShift
        Get
            Return _Shift
        End Get
        Private Set(value As MEvShift)
            ' Unlike the per-day list class, this setter stores Nothing as given.
            _Shift = value
        End Set
    End Property


#Region " Empty Data Sets "
#End Region

#Region " Summary Text "
    ''' <summary>
    ''' Creates summary times for this set's begin, end and shift, then gives them a read-only view
    ''' of every per-day list.
    ''' </summary>
    Public Function GetSummaryText(machineTool As MachineTool) As ChtMachineDaySummaryText
        Dim summaryTimes As ChtMachineDaySummaryTimes = ChtMachineDaySummaryTimes.Create(BeginTime, EndTime, Shift)
        Return summaryTimes.GetSummaryText(machineTool, DataPointsSet.AsReadOnly())
    End Function
#End Region

End Class
