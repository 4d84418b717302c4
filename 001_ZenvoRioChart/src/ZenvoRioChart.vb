' Builds categorized session data points through a factory that returns Nothing when the record or
' category is missing, and declares a plain list of base session data points.
Imports System.Collections.Generic
Imports Sf703ToolsCommon

Public Class XMEvSessionDataPointCategorized
    Inherits MEvSessionDataPoint

    ''' <summary>
    ''' Private, so instances come only from Create, which screens out missing arguments first.
    ''' </summary>
    Private Sub New(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory)
        MyBase.New(r, oShift, c)
    End Sub

    Public Overloads Shared Function Create(ByVal r As MEvDataRecord, ByVal oShift As MEvShift, ByVal c As Cht7DayDataCategory) As XMEvSessionDataPointCategorized
        ' A missing shift is not checked here and is passed on as is.
        If r Is Nothing Then
            Return Nothing
        End If

        If c Is Nothing Then
            Return Nothing
        End If

        Return New XMEvSessionDataPointCategorized(r, oShift, c)

    End Function

End Class

''' <summary>
''' Adds no members beyond the generic list.
''' </summary>
Public Class MEvSessionDataPointsOriginal
    Inherits List(Of MEvSessionDataPoint)


End Class
