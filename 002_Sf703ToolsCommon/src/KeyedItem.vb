Option Strict On
Option Explicit On

''' <summary>
''' Base of the items that are looked up by a string key. KeyValue is "K:" followed by the item id,
''' the same form ZalvaNix's DataItem.Key gives for the same row.
''' </summary>
Public MustInherit Class KeyedItem
    Public Enum EKeyedItemType
        Undefined
        MEvDataItem
        MEvStateList
        MEvStateValue
    End Enum

    Public MustOverride ReadOnly Property KeyedItemId As Integer
    Public MustOverride ReadOnly Property KeyedItemType As EKeyedItemType

    Public ReadOnly Property KeyValue As String
        Get
            Return String.Format("K:{0}", Me.KeyedItemId)
        End Get
    End Property
End Class
