''' <summary>
''' Shared helpers for the ZenvoRio settings; the setting enums themselves are those of
''' ZenvoRio.Configuration.
''' </summary>
Public Class SfConstants

    ''' <summary>
    ''' Sunday (0) gives FirstDayOfWeek.Sunday (1), through Saturday (6) giving Saturday (7).
    ''' </summary>
    Public Shared Function ReportFilterDayOfWeekIdToFirstDayOfWeek(ByVal enmDayOfWeekId As ZenvoRio.Configuration.ReportFilterDayOfWeekIdEnum) As Microsoft.VisualBasic.FirstDayOfWeek
        Return CType(enmDayOfWeekId + 1, Microsoft.VisualBasic.FirstDayOfWeek)
    End Function

End Class
