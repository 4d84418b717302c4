Option Strict On
Option Explicit On

''' <summary>
''' One machine event data item (a row of ME2DataItem). Its row values are in Properties.
''' </summary>
Public Class MEvDataItem
    Inherits KeyedItem
    Implements IMemberItem, IMEvDataItem

    ''' <summary>
    ''' The row values the charts and record queries read.
    ''' </summary>
    Public Class DataItemProperties
        Public Property RecordId As Integer
        Public Property DataItemNumber As Integer
        ''' <summary>
        ''' Starts as an empty string so that ItemName and BaseDataItemName never return Nothing for
        ''' an item made only from a record id.
        ''' </summary>
        Public Property DataItemName As String = ""
        Public Property RequiresIdentifier As Boolean
        Public Property ValueTypeId As MEvConstants.EMEvValueTypeId
        Public Property ValueList As MEvValueList

        Public ReadOnly Property ValueTypeName As String
            Get
                ' Gives the enum member's name, so a ValueTypeId of 1 reads "Session".
                Return Me.ValueTypeId.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Made together with the item and never replaced. Properties returns this same object, so
    ''' changes made through it change the item itself.
    ''' </summary>
    Private m_Properties As New DataItemProperties
    ''' <summary>
    ''' Set only by UpdateHasDataPoints, which can turn it True but never back to False.
    ''' </summary>
    Private m_blnHasDataPoints As Boolean = False

    ''' <summary>
    ''' Private, so an item can only be made through the Create functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create(ByVal intRecordId As Integer, ByVal intDataItemNumber As Integer, ByVal strDataItemName As String, ByVal strLabel As String, ByVal blnRequiresIdentifier As Boolean, ByVal strIdentifierName As String, ByVal enmIdentifierObjectTypeId As MEvConstants.EMEvIdentifierObjectTypeId, ByVal enmIdentifierObjectModeId As MEvConstants.EMEvIdentifierObjectModeId, ByVal enmDataItemTypeId As MEvConstants.EMEvDataItemTypeId, ByVal blnOkToModify As Boolean, ByVal blnOkToRemove As Boolean, ByVal enmValueTypeId As MEvConstants.EMEvValueTypeId, ByVal oValueList As MEvValueList, ByVal blnHasItemData As Boolean, ByVal enmItemDataTypeId As MEvConstants.EMEvItemDataTypeId, ByVal strItemDataDescription As String, ByVal enmUtilizationRoleId As MEvConstants.EMEvUtilizationRoleId) As MEvDataItem
        ' Uses the one-argument Create so the record id is set first. The row values below are
        ' then written into that item's Properties object.
        Dim oItem As MEvDataItem = Create(intRecordId)
        With oItem.Properties
            .DataItemNumber = intDataItemNumber
            .DataItemName = strDataItemName
            .RequiresIdentifier = blnRequiresIdentifier
            .ValueTypeId = enmValueTypeId
            .ValueList = oValueList
        End With
        Return oItem
    End Function

    ''' <summary>
    ''' An item holding only its record id, used as a lookup key.
    ''' </summary>
    Public Shared Function Create(ByVal intRecordId As Integer) As MEvDataItem
        Dim oItem As New MEvDataItem
        oItem.Properties.RecordId = intRecordId
        Return oItem
    End Function

    Public ReadOnly Property Properties As DataItemProperties
        Get
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property ItemName As String
        Get
            Return m_Properties.DataItemName
        End Get
    End Property

    ''' <summary>
    ''' True once a chart run has found a data point for this item.
    ''' </summary>
    Public ReadOnly Property HasDataPoints As Boolean
        Get
            Return m_blnHasDataPoints
        End Get
    End Property

    Public Sub UpdateHasDataPoints(ByVal dp As ChtDataPoint)
        ' A Nothing point leaves the flag unchanged. Any real point sets it, and once True it
        ' stays True.
        If dp IsNot Nothing Then m_blnHasDataPoints = True
    End Sub

#Region "KeyedItem"
    Public Overrides ReadOnly Property KeyedItemId As Integer
        Get
            ' KeyValue is built from this id, so a RecordId of 42 gives the key "K:42".
            Return m_Properties.RecordId
        End Get
    End Property
    Public Overrides ReadOnly Property KeyedItemType As KeyedItem.EKeyedItemType
        Get
            Return KeyedItem.EKeyedItemType.MEvDataItem
        End Get
    End Property
#End Region
#Region "IMemberItem, IMEvDataItem"
    Public ReadOnly Property ItemId As Integer Implements IMemberItem.ItemId
        Get
            ' Returns the same RecordId as KeyedItemId, so the id in the membership table and the
            ' keyed lookup always refer to the same row.
            Return m_Properties.RecordId
        End Get
    End Property
    Public ReadOnly Property BaseRecordId As Integer Implements IMEvDataItem.BaseRecordId
        Get
            ' MEvDataItems.ItemByReference matches items by this value, so an item made by
            ' Create(intRecordId) alone is enough to find the full item.
            Return m_Properties.RecordId
        End Get
    End Property
    Public ReadOnly Property BaseDataItemName As String Implements IMEvDataItem.BaseDataItemName
        Get
            Return m_Properties.DataItemName
        End Get
    End Property
    Public ReadOnly Property BaseDataItemNumber As Integer Implements IMEvDataItem.BaseDataItemNumber
        Get
            ' The data item number is a separate value from RecordId, and it is not used in
            ' KeyValue.
            Return m_Properties.DataItemNumber
        End Get
    End Property
#End Region
End Class
