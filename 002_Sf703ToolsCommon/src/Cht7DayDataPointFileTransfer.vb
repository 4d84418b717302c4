Option Explicit On
Option Strict On

''' <summary>
''' One record of a file transfer as Cht7DayDataPointFileTransfers collects it.
''' </summary>
Public Class Cht7DayDataPointFileTransfer
    Private Sub New(dp As DncFileTransferDataPoint)
        Me.DataPoint = dp
    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing point.
    ''' </summary>
    Public Shared Function Create(dp As DncFileTransferDataPoint) As Cht7DayDataPointFileTransfer
        If dp Is Nothing Then Return Nothing
        Return New Cht7DayDataPointFileTransfer(dp)
    End Function

    Private _dataPoint As DncFileTransferDataPoint = Nothing
    Public Property DataPoint() As DncFileTransferDataPoint
        Get
            Return _dataPoint
        End Get
        Private Set(ByVal value As DncFileTransferDataPoint)
            _dataPoint = value
        End Set
    End Property
End Class
