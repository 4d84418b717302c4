''' <summary>
''' Column layout of a session edit list (ZalvaNix's filtered sessions list). The items of the
''' list are MEvSessionHistoryItem objects, so each binding path starts at DataRecord.
''' </summary>
Public Class MEvSessionHistoryListViewData

    ''' <summary>
    ''' The list's items: the open and close records of the sessions that end in the span
    ''' (MEvDataRecords.GetFilteredSessionRecords), oldest first.
    ''' </summary>
    Public Shared Function GetSessionItems(ByVal idi As IMEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal editedFilter As MEvDataRecords.EEditedFilter) As List(Of MEvSessionHistoryItem)
        Dim items As New List(Of MEvSessionHistoryItem)
        With MyData.MachineEventHandler
            For Each dr As MEvDataRecord In .DataRecords.GetFilteredSessionRecords(.DataItems.ItemByReference(idi), im, startTime, endTime, editedFilter)
                items.Add(New MEvSessionHistoryItem(dr))
            Next
        End With
        Return items
    End Function

    Public Class ColumnDefinition
        Private m_Header As Object
        Private m_strBindingSource As String

        Public Sub New(ByVal header As Object, ByVal strBindingSource As String)
            m_Header = header
            m_strBindingSource = strBindingSource
        End Sub

        Public ReadOnly Property Header() As Object
            Get
                Return m_Header
            End Get
        End Property

        ''' <summary>
        ''' The binding path from the list item, e.g. DataRecord.DateTimeStamp.
        ''' </summary>
        Public ReadOnly Property BindingSource() As String
            Get
                Return m_strBindingSource
            End Get
        End Property
    End Class

    Public Class ColumnDefinitions
        Public Enum TypeId
            ListView
        End Enum

        Private m_Items As New List(Of ColumnDefinition)

        Public ReadOnly Property Items() As List(Of ColumnDefinition)
            Get
                Return m_Items
            End Get
        End Property
    End Class

    Public Class ColumnDefinitionsFactory
        Private m_DataItem As MEvDataItem = Nothing

        Private Sub New(ByVal di As MEvDataItem)
            m_DataItem = di
        End Sub

        Public Shared Function Create(ByVal idi As IMEvDataItem) As ColumnDefinitionsFactory
            Return New ColumnDefinitionsFactory(MyData.MachineEventHandler.DataItems.ItemByReference(idi))
        End Function

        ''' <summary>
        ''' A session close runs from its ElapsedTime start to its time stamp. The identifier column
        ''' is added only for a data item that requires an identifier.
        ''' </summary>
        Public Function GetRecordColumnDefinitions(ByVal enmTypeId As ColumnDefinitions.TypeId) As ColumnDefinitions
            Dim cds As New ColumnDefinitions
            cds.Items.Add(New ColumnDefinition("Start", "DataRecord.ElapsedTime.StartTime"))
            cds.Items.Add(New ColumnDefinition("End", "DataRecord.DateTimeStamp"))
            cds.Items.Add(New ColumnDefinition("Duration", "DataRecord.ElapsedTime.Span"))
            If m_DataItem IsNot Nothing AndAlso m_DataItem.Properties.RequiresIdentifier Then
                cds.Items.Add(New ColumnDefinition("Identifier", "DataRecord.IdentifierValue"))
            End If
            cds.Items.Add(New ColumnDefinition("Version", "DataRecord.RecordVersion"))
            Return cds
        End Function
    End Class

End Class
