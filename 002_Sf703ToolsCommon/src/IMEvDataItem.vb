Option Strict On
Option Explicit On

''' <summary>
''' What the record queries need to know of a data item that may come from another part (ZalvaNix's
''' DataItem): MEvDataItems.ItemByReference maps it to an MEvDataItem through BaseRecordId.
''' </summary>
Public Interface IMEvDataItem
    ReadOnly Property BaseRecordId As Integer
    ReadOnly Property BaseDataItemName As String
    ReadOnly Property BaseDataItemNumber As Integer
End Interface
