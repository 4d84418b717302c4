''' <summary>
''' The machine event hub (Utility.MyData.MachineEventHandler): data items, state lists, the
''' membership between them and the MachEv2 record queries, each built on first use.
''' </summary>
Public Class MEvHandler

    Private m_DataItems As MEvDataItems = Nothing
    Public ReadOnly Property DataItems() As MEvDataItems
        Get
            If m_DataItems Is Nothing Then
                m_DataItems = New MEvDataItems
            End If
            Return m_DataItems
        End Get
    End Property

    Private m_StateLists As MEvStateLists = Nothing
    Public ReadOnly Property StateLists() As MEvStateLists
        Get
            If m_StateLists Is Nothing Then
                m_StateLists = New MEvStateLists
            End If
            Return m_StateLists
        End Get
    End Property

    Private m_StateListDataItem As Membership = Nothing
    ''' <summary>
    ''' Which state list a data item belongs to.
    ''' </summary>
    Public ReadOnly Property StateListDataItem() As Membership
        Get
            If m_StateListDataItem Is Nothing Then
                m_StateListDataItem = New Membership(Membership.EMembershipType.StateListDataItem, Me.StateLists, Me.DataItems)
            End If
            Return m_StateListDataItem
        End Get
    End Property

    ''' <summary>
    ''' The library holds no session lists, so a session data item has no value list.
    ''' </summary>
    Public ReadOnly Property SessionListDataItem() As Membership
        Get
            Return Nothing
        End Get
    End Property

    Private m_DataRecords As MEvDataRecords = Nothing
    Public ReadOnly Property DataRecords() As MEvDataRecords
        Get
            If m_DataRecords Is Nothing Then
                m_DataRecords = New MEvDataRecords
            End If
            Return m_DataRecords
        End Get
    End Property

    Friend Function GetMachineUtilizationDataCombined(ByVal itemStatus As ToolStripItem, ByVal oFilter As ChartFilter, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As List(Of MachineUtilizationCombined)
        Return Me.DataRecords.GetMachineUtilizationDataCombined(itemStatus, oFilter, dtmUpdateTime, oShift)
    End Function

End Class
