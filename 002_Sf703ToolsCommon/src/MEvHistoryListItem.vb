''' <summary>
''' One record of an edit list with the changes made to it but not yet saved
''' (MEvDataRecords.SaveChanges writes them).
''' </summary>
Public Class MEvHistoryListItem

    Private m_DataRecord As MEvDataRecord = Nothing
    Private m_UpdatedValues As New UpdatedValues

    Public Sub New(ByVal dr As MEvDataRecord)
        m_DataRecord = dr
    End Sub

    Public ReadOnly Property DataRecord() As MEvDataRecord
        Get
            Return m_DataRecord
        End Get
    End Property

    Public Function GetUpdatedValues() As UpdatedValues
        Return m_UpdatedValues
    End Function

    ''' <summary>
    ''' The new values by change kind. A Get function returns False, leaving its argument as
    ''' passed, when that kind has no new value.
    ''' </summary>
    Public Class UpdatedValues
        Private m_Timestamps As New Dictionary(Of PendingChange.EChangeId, Date)

        Public Sub SetNewTimestamp(ByVal enmChangeId As PendingChange.EChangeId, ByVal dtmValue As Date)
            m_Timestamps(enmChangeId) = dtmValue
        End Sub

        Public Function HasChanges() As Boolean
            Return m_Timestamps.Count > 0
        End Function

        Public Function HasChange(ByVal enmChangeId As PendingChange.EChangeId) As Boolean
            Return m_Timestamps.ContainsKey(enmChangeId)
        End Function

        Public Function GetNewTimestamp(ByVal enmChangeId As PendingChange.EChangeId, ByRef dtmValue As Date) As Boolean
            If Not m_Timestamps.ContainsKey(enmChangeId) Then Return False
            dtmValue = m_Timestamps(enmChangeId)
            Return True
        End Function

        ''' <summary>
        ''' No caller sets new bad parts, so the stored values are always kept.
        ''' </summary>
        Public Function GetNewBadPartsThisCycle(ByRef intValue As Integer) As Boolean
            Return False
        End Function

        Public Function GetNewBadPartsNominalSeconds(ByRef intValue As Integer) As Boolean
            Return False
        End Function
    End Class

End Class

''' <summary>
''' A session record (open or close) of the edit list. SaveChanges saves the session's start
''' record too when a close's start time or next idle start changed.
''' </summary>
Public Class MEvSessionHistoryItem
    Inherits MEvHistoryListItem

    Public Sub New(ByVal dr As MEvDataRecord)
        MyBase.New(dr)
    End Sub

End Class
