Imports System.Data.OleDb

''' <summary>
''' The first and last event time of a data item on one machine, with its session count
''' (MEvDataRecords.GetDateRange).
''' </summary>
Public Class MEvDateRange

    ''' <summary>
    ''' The select list GetDateRange puts before FROM [MachEv2]: first and last time stamp.
    ''' </summary>
    Public Shared ReadOnly SQLFieldList As String = _
        "MIN(" & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & "), " & _
        "MAX(" & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & ")"

    Private m_dtmBeginDate As Date
    Private m_dtmEndDate As Date
    Private m_intSessionCount As Integer = 0

    Private Sub New(ByVal dtmBeginDate As Date, ByVal dtmEndDate As Date, ByVal intSessionCount As Integer)
        m_dtmBeginDate = dtmBeginDate
        m_dtmEndDate = dtmEndDate
        m_intSessionCount = intSessionCount
    End Sub

    ''' <summary>
    ''' Reads the one row of the SQLFieldList query. Nothing when no record matched (the
    ''' minimum is null).
    ''' </summary>
    Public Shared Function FetchData(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal intSessionCount As Integer, ByVal d As OleDbDataReader) As MEvDateRange
        If Not d.Read() OrElse d.IsDBNull(0) Then
            Return Nothing
        End If
        Return New MEvDateRange(d.GetDateTime(0), d.GetDateTime(1), intSessionCount)
    End Function

    Public ReadOnly Property BeginDate() As Date
        Get
            Return m_dtmBeginDate
        End Get
    End Property

    Public ReadOnly Property EndDate() As Date
        Get
            Return m_dtmEndDate
        End Get
    End Property

    Public ReadOnly Property SessionCount() As Integer
        Get
            Return m_intSessionCount
        End Get
    End Property

End Class
