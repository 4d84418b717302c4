Option Strict On
Option Explicit On

''' <summary>
''' Base of the value lists a data item takes its values from (MEvStateList).
''' </summary>
Public MustInherit Class MEvValueList
    Inherits KeyedItem

    Public MustOverride ReadOnly Property ValueListKey As String
    Public MustOverride ReadOnly Property ValueListName As String
    Public MustOverride ReadOnly Property ValueListNumber As Integer
    Public MustOverride ReadOnly Property ValueListValues As MEvValueCollection
End Class

''' <summary>
''' Base of the values of one value list (MEvStateValues).
''' </summary>
Public MustInherit Class MEvValueCollection
    Inherits System.Collections.Generic.List(Of MEvDataValue)
End Class

''' <summary>
''' Base of one value of a value list (MEvStateValue).
''' </summary>
Public MustInherit Class MEvDataValue
    Inherits KeyedItem

    Public MustOverride ReadOnly Property DataValueDataDescription As String
    Public MustOverride ReadOnly Property DataValueDataTypeId As MEvConstants.EMEvValueDataTypeId
    Public MustOverride ReadOnly Property DataValueDataTypeName As String
    Public MustOverride ReadOnly Property DataValueHasData As Boolean
    Public MustOverride ReadOnly Property DataValueRRCLabel As String
End Class
