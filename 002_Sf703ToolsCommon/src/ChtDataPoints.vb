' Keeps every data point it is given, and also keeps separate lists of the points whose transfer
' succeeded and the points whose transfer failed. Each list is exposed read-only.
Imports System.Collections.ObjectModel

Public Class ChtDataPoints
    Private _Points As New List(Of ChtDataPoint)
    Private _SuccessfulTransfers As New List(Of ChtDataPoint)
    Private _FailedTransfers As New List(Of ChtDataPoint)
    Public ReadOnly Property Points() As ReadOnlyCollection(Of ChtDataPoint)
        Get
            Return Me._Points.AsReadOnly
        End Get
    End Property
    Public Sub New()

    End Sub

    Public ReadOnly Property SuccessfulTransfers() As ReadOnlyCollection(Of ChtDataPoint)
        Get
            Return Me._SuccessfulTransfers.AsReadOnly
        End Get
    End Property
    Public ReadOnly Property FailedTransfers() As ReadOnlyCollection(Of ChtDataPoint)
        Get
            Return Me._FailedTransfers.AsReadOnly
        End Get
    End Property
    ''' <summary>
    ''' Each list holds a point at most once, checked with List.Contains, so adding the same point
    ''' again changes nothing. A point that reports both succeeded and failed goes into both
    ''' transfer lists.
    ''' </summary>
    Public Sub Add(ByVal dp As ChtDataPoint)
        If Not Me._Points.Contains(dp) Then
            Me._Points.Add(dp)
        End If
        If dp.TransferSucceeded AndAlso Not Me._SuccessfulTransfers.Contains(dp) Then
            Me._SuccessfulTransfers.Add(dp)
        End If
        If dp.TransferFailed AndAlso Not Me._FailedTransfers.Contains(dp) Then
            Me._FailedTransfers.Add(dp)
        End If
    End Sub

End Class
