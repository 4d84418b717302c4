''' <summary>
''' The kinds of change an edited session record can carry (MEvHistoryListItem.UpdatedValues).
''' </summary>
Public Class PendingChange

    Public Enum EChangeId
        StartTime
        NextIdleStart
        EndTime
        MarkTime
        BadParts
    End Enum

End Class
