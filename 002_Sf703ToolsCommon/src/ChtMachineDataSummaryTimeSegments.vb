' Holds a list of typed elapsed-time segments, each pairing a summary time type with a TimeSpan.
' Segments come only from the shared Create, which maps an undefined type to IdleOrNoData. The
' list class appends each created segment and returns it, and callers see the list read-only
' through Items.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Public Class ChtMachineDataSummaryTimeSegments
    Private _Items As New List(Of ChtMachineDataSummaryTimeSegment)
    Public ReadOnly Property Items() As ReadOnlyCollection(Of ChtMachineDataSummaryTimeSegment)
        Get
            Return Me._Items.AsReadOnly
        End Get
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns the segment just appended so the caller can use it directly. Entries keep insertion
    ''' order, and several segments of the same type are allowed.
    ''' </summary>
    Public Function Add(ByVal typeId As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType, ByVal elapsedTime As TimeSpan) As ChtMachineDataSummaryTimeSegment
        Dim s As ChtMachineDataSummaryTimeSegment = ChtMachineDataSummaryTimeSegment.Create(typeId, elapsedTime)
        If Not s Is Nothing Then
            Me._Items.Add(s)
            Return s
        Else
            Return Nothing
        End If
    End Function
End Class

Public Class ChtMachineDataSummaryTimeSegment
    ''' <summary>
    ''' IdleOrNoData and zero are what a segment holds when no values are given to it.
    ''' </summary>
    Private _typeId As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData
    Private _elapsedTime As TimeSpan = TimeSpan.Zero
    Public Property TypeId() As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType
        Get
            Return Me._typeId
        End Get
        Private Set(ByVal value As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType)
            Me._typeId = value
        End Set
    End Property

    Public Property ElapsedTime() As TimeSpan
        Get
            Return Me._elapsedTime
        End Get
        Private Set(ByVal value As TimeSpan)
            Me._elapsedTime = value
        End Set
    End Property
    
    ' Provide a way to construct a default segment.
    Private Sub New()

    End Sub
    Private Sub New(ByVal typeId As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType, ByVal elapsedTime As TimeSpan)
        Me.TypeId = typeId
        Me.ElapsedTime = elapsedTime
    End Sub
    ''' <summary>
    ''' Any type outside the enum, for example 99 cast to it, is stored as IdleOrNoData. The elapsed
    ''' time is kept as given, with no range check.
    ''' </summary>
    Public Shared Function Create(ByVal typeId As ChtMachineDaySummaryTimes.ESummaryElapsedTimeType, ByVal elapsedTime As TimeSpan) As ChtMachineDataSummaryTimeSegment
        If Not [Enum].IsDefined(GetType(ChtMachineDaySummaryTimes.ESummaryElapsedTimeType), typeId) Then
            typeId = ChtMachineDaySummaryTimes.ESummaryElapsedTimeType.IdleOrNoData
        End If
        Return New ChtMachineDataSummaryTimeSegment(typeId, elapsedTime)
    End Function
End Class
