' Loads every row of the ME2DataItem table through OleDb, builds an MEvDataItem from each row, and
' keeps the items in this list and in three dictionaries keyed by KeyValue, RecordId and
' DataItemNumber. Each lookup calls Refresh first, and Refresh reads the database only until one
' load has finished. A row's columns are matched to EFieldName by name, and any column or value
' that cannot be matched or converted leaves that field at its default. Items of State or Session
' value type also get a value list from the parent handler's memberships.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Data.OleDb

Public Class MEvDataItems
    Inherits List(Of MEvDataItem)
    Implements Sf703ToolsCommon.IMemberItems

#Region "Reference Data for Members"
    ''' <summary>
    ''' Only the names count: Refresh parses each column name into this enum with case ignored, so a
    ''' renamed column is silently skipped. GroupNumber has a name here but no case in Refresh, so
    ''' that column is read and dropped.
    ''' </summary>
    Private Shadows Enum EFieldName
        RecordId = 0
        DataItemName
        DataItemNumber
        GroupNumber
        DataItemLabel
        ValueTypeId
        RequiresIdentifier
        IdentifierName
        IdentifierObjectTypeId
        IdentifierObjectModeId
        DataItemTypeId
        OkToModify
        OkToRemove
        HasItemData
        ItemDataTypeId
        ItemDataDescription
        UtilizationRoleId
    End Enum
    'Data members must match values from the following table
    Private Const m_mediscTableName As String = "ME2DataItem"
#End Region

    Public Enum EMEvDataItemStandard
        Run = -1 'Internal pseudo ID, the next is ProcessCode.Run=7021 as handled by ProcessCodes
    End Enum

    ''' <summary>
    ''' Gives the pseudo ID -1, which matches no DataItemNumber loaded from the table.
    ''' </summary>
    Public ReadOnly Property MonitorStatusDataItemDefaultId() As EMEvDataItemStandard
        Get
            Return EMEvDataItemStandard.Run
        End Get
    End Property

    Private m_DictionaryByKey As New Dictionary(Of String, MEvDataItem)
    ''' <summary>
    ''' Loads on first use, then looks up by KeyValue. A missing key throws KeyNotFoundException and
    ''' a Nothing key throws ArgumentNullException; both are caught and turned into Nothing.
    ''' </summary>
    Public Function ItemByKey(ByVal strKey As String) As MEvDataItem
        Refresh()
        Try
            Return m_DictionaryByKey.Item(strKey)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Private m_DictionaryById As New Dictionary(Of Integer, MEvDataItem)
    Private m_DictionaryByDataItemNumber As New Dictionary(Of Integer, MEvDataItem)
    ''' <summary>
    ''' Set only after the whole load completes. If opening, reading or adding throws, it stays
    ''' False, and the next lookup clears everything and reloads from the start.
    ''' </summary>
    Private IsRefreshed As Boolean = False
    Public Sub Refresh()
        ' Later calls return at once, so rows changed in the table after the first load are not
        ' seen.
        If IsRefreshed Then Return
        ' The list and all three dictionaries are emptied together, because AddItem fills all
        ' four.
        Me.Clear()
        m_DictionaryByKey.Clear()
        m_DictionaryById.Clear()
        m_DictionaryByDataItemNumber.Clear()

        Using cnActive As New System.Data.OleDb.OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
            cnActive.Open()
            Dim aCmd As OleDbCommand = cnActive.CreateCommand()
            aCmd.CommandText = "SELECT * FROM " & SQLDelimit(TableName)

            Using drDataItem As OleDbDataReader = aCmd.ExecuteReader()
                ' These locals are declared once outside the row loop, so the loop resets them for
                ' every row.
                Dim intRecordId As Integer = Nothing
                Dim strDataItemName As String = Nothing
                Dim intDataItemNumber As Integer = Nothing
                Dim strLabel As String = Nothing
                Dim strIdentifierName As String = Nothing
                Dim enmValueTypeId As MEvConstants.EMEvValueTypeId = Nothing
                Dim blnRequiresIdentifier As Boolean = Nothing
                Dim enmIdentifierObjectTypeId As MEvConstants.EMEvIdentifierObjectTypeId = Nothing
                Dim enmIdentifierObjectModeId As MEvConstants.EMEvIdentifierObjectModeId = Nothing
                Dim enmItemType As MEvConstants.EMEvDataItemTypeId = Nothing
                Dim blnOkToModify As Boolean = Nothing
                Dim blnOkToRemove As Boolean = Nothing
                Dim blnHasItemData As Boolean = Nothing
                Dim enmItemDataTypeId As MEvConstants.EMEvItemDataTypeId = Nothing
                Dim strItemDataDescription As String = Nothing
                Dim enmUtilizationRoleId As MEvConstants.EMEvUtilizationRoleId = Nothing

                While drDataItem.Read()
                    ' The reset keeps a value from the previous row from carrying over into a row
                    ' that lacks that column or has it null. Defaults: Generic value type, no
                    ' identifier object, Id mode, Singleton, Text item data, Information role.
                    intRecordId = Nothing
                    strDataItemName = ""
                    intDataItemNumber = Nothing
                    strLabel = ""
                    enmValueTypeId = MEvConstants.EMEvValueTypeId.Generic
                    blnRequiresIdentifier = Nothing
                    strIdentifierName = ""
                    enmIdentifierObjectTypeId = MEvConstants.EMEvIdentifierObjectTypeId.None
                    enmIdentifierObjectModeId = MEvConstants.EMEvIdentifierObjectModeId.Id
                    enmItemType = MEvConstants.EMEvDataItemTypeId.Singleton
                    blnOkToModify = Nothing
                    blnOkToRemove = Nothing
                    blnHasItemData = Nothing
                    enmItemDataTypeId = MEvConstants.EMEvItemDataTypeId.Text
                    strItemDataDescription = ""
                    enmUtilizationRoleId = MEvConstants.EMEvUtilizationRoleId.Information

                    ' The loop walks the columns by index and switches on each name, so column
                    ' order in the table does not matter.
                    For intFieldIdx As Integer = 0 To drDataItem.FieldCount - 1
                        Dim blnIsNull As Boolean = drDataItem.IsDBNull(intFieldIdx)
                        Dim ofieldValue As Object = Nothing
                        If Not blnIsNull Then ofieldValue = drDataItem(intFieldIdx)
                        Dim strFieldName As String = drDataItem.GetName(intFieldIdx)
                        Try
                            ' Enum.Parse throws for a column name that is not in EFieldName. The
                            ' empty Catch also swallows failed conversions, so a bad value leaves
                            ' only that one field at its default.
                            Dim fld As EFieldName = CType(System.Enum.Parse(GetType(EFieldName), strFieldName, True), EFieldName)
                            Select Case fld
                                ' These three columns have no null check. CInt(Nothing) gives 0
                                ' and CStr(Nothing) gives Nothing, so a null name becomes Nothing
                                ' rather than "".
                                Case EFieldName.RecordId : intRecordId = CInt(ofieldValue)
                                Case EFieldName.DataItemName : strDataItemName = CStr(ofieldValue)
                                Case EFieldName.DataItemNumber : intDataItemNumber = CInt(ofieldValue)

                                ' For the remaining columns a null keeps the default set at the
                                ' top of the row.
                                Case EFieldName.DataItemLabel : If Not blnIsNull Then strLabel = CStr(ofieldValue)
                                Case EFieldName.ValueTypeId : If Not blnIsNull Then enmValueTypeId = CType(ofieldValue, MEvConstants.EMEvValueTypeId)
                                Case EFieldName.RequiresIdentifier : If Not blnIsNull Then blnRequiresIdentifier = CBool(ofieldValue)
                                Case EFieldName.IdentifierName : If Not blnIsNull Then strIdentifierName = CStr(ofieldValue)
                                Case EFieldName.IdentifierObjectTypeId : If Not blnIsNull Then enmIdentifierObjectTypeId = CType(ofieldValue, MEvConstants.EMEvIdentifierObjectTypeId)
                                Case EFieldName.IdentifierObjectModeId : If Not blnIsNull Then enmIdentifierObjectModeId = CType(ofieldValue, MEvConstants.EMEvIdentifierObjectModeId)
                                Case EFieldName.DataItemTypeId : If Not blnIsNull Then enmItemType = CType(ofieldValue, MEvConstants.EMEvDataItemTypeId)
                                Case EFieldName.OkToModify : If Not blnIsNull Then blnOkToModify = CBool(ofieldValue)
                                Case EFieldName.OkToRemove : If Not blnIsNull Then blnOkToRemove = CBool(ofieldValue)
                                Case EFieldName.HasItemData : If Not blnIsNull Then blnHasItemData = CBool(ofieldValue)
                                Case EFieldName.ItemDataTypeId : If Not blnIsNull Then enmItemDataTypeId = CType(ofieldValue, MEvConstants.EMEvItemDataTypeId)
                                Case EFieldName.ItemDataDescription : If Not blnIsNull Then strItemDataDescription = CStr(ofieldValue)
                                Case EFieldName.UtilizationRoleId : If Not blnIsNull Then enmUtilizationRoleId = CType(ofieldValue, MEvConstants.EMEvUtilizationRoleId)
                            End Select
                        Catch ex As Exception
                        End Try
                    Next

                    Dim oValueList As MEvValueList = Nothing
                    ' Only State and Session items get a value list, taken from the matching
                    ' membership on the handler; any other value type passes Nothing.
                    Select Case enmValueTypeId
                        Case MEvConstants.EMEvValueTypeId.State
                            oValueList = GetValueListByRecordId(intRecordId, Me.Parent.StateListDataItem)
                        Case MEvConstants.EMEvValueTypeId.Session
                            oValueList = GetValueListByRecordId(intRecordId, Me.Parent.SessionListDataItem)
                    End Select

                    ' AddItem throws on a duplicate key, RecordId or DataItemNumber. Nothing here
                    ' catches that, so the load stops with IsRefreshed still False.
                    AddItem(intRecordId, intDataItemNumber, strDataItemName, strLabel, blnRequiresIdentifier, strIdentifierName, enmIdentifierObjectTypeId, enmIdentifierObjectModeId, enmItemType, blnOkToModify, blnOkToRemove, enmValueTypeId, oValueList, blnHasItemData, enmItemDataTypeId, strItemDataDescription, enmUtilizationRoleId)
                End While

            End Using

        End Using
        IsRefreshed = True
    End Sub
    Private Function AddItem(ByVal intRecordId As Integer, ByVal intDataItemNumber As Integer, ByVal strDataItemName As String, Optional ByVal strLabel As String = Nothing, Optional ByVal blnRequiresIdentifier As Boolean = Nothing, Optional ByVal strIdentifierName As String = Nothing, Optional ByVal enmIdentifierObjectTypeId As MEvConstants.EMEvIdentifierObjectTypeId = MEvConstants.EMEvIdentifierObjectTypeId.None, Optional ByVal enmIdentifierObjectModeId As MEvConstants.EMEvIdentifierObjectModeId = MEvConstants.EMEvIdentifierObjectModeId.Id, Optional ByVal enmDataItemTypeId As MEvConstants.EMEvDataItemTypeId = MEvConstants.EMEvDataItemTypeId.Singleton, Optional ByVal blnOkToModify As Boolean = Nothing, Optional ByVal blnOkToRemove As Boolean = Nothing, Optional ByVal enmValueTypeId As MEvConstants.EMEvValueTypeId = MEvConstants.EMEvValueTypeId.Generic, Optional ByRef oValueList As MEvValueList = Nothing, Optional ByVal blnHasItemData As Boolean = Nothing, Optional ByVal enmItemDataTypeId As MEvConstants.EMEvItemDataTypeId = MEvConstants.EMEvItemDataTypeId.Text, Optional ByVal strItemDataDescription As String = Nothing, Optional ByVal enmUtilizationRoleId As MEvConstants.EMEvUtilizationRoleId = MEvConstants.EMEvUtilizationRoleId.Information) As MEvDataItem

        Dim oItem As MEvDataItem = MEvDataItem.Create(intRecordId, intDataItemNumber, strDataItemName, strLabel, blnRequiresIdentifier, strIdentifierName, enmIdentifierObjectTypeId, enmIdentifierObjectModeId, enmDataItemTypeId, blnOkToModify, blnOkToRemove, enmValueTypeId, oValueList, blnHasItemData, enmItemDataTypeId, strItemDataDescription, enmUtilizationRoleId)

        ' The item goes into the list first, then into each dictionary in turn. If a
        ' Dictionary.Add throws on a duplicate, the item stays in the list and in any dictionary
        ' already filled.
        Me.Add(oItem)
        m_DictionaryByKey.Add(oItem.KeyValue, oItem)
        m_DictionaryById.Add(oItem.Properties.RecordId, oItem)
        m_DictionaryByDataItemNumber.Add(oItem.Properties.DataItemNumber, oItem)
        Return oItem
    End Function

#Region "Initialize from Members table"
    Private m_Parent As MEvHandler = Nothing
    ''' <summary>
    ''' Resolved from Utility.MyData.MachineEventHandler on first use and cached once it is not
    ''' Nothing. While the handler is Nothing, each access asks again.
    ''' </summary>
    Friend ReadOnly Property Parent() As MEvHandler
        Get
            If m_Parent Is Nothing Then
                m_Parent = Utility.MyData.MachineEventHandler
            End If
            Return m_Parent
        End Get
    End Property

    ''' <summary>
    ''' A throwaway item that carries only the record id serves as the key into the membership. The
    ''' container collection is refreshed, and the first container is returned as MEvValueList. The
    ''' result is Nothing when there are no containers or when the first one is another type; later
    ''' containers are never looked at.
    ''' </summary>
    Private Function GetValueListByRecordId(ByVal intRecordId As Integer, ByRef oMbr As Membership) As MEvValueList
        ' Without a membership on the handler, the item simply gets no value list.
        If oMbr Is Nothing Then Return Nothing
        Dim oitmLookup As MEvDataItem = MEvDataItem.Create(intRecordId)
        Dim oCont As MemberItemContainers = oMbr.Item(oitmLookup)

        oCont.Refresh()
        For Each oContItem As IMemberContainer In oCont
            Return TryCast(oContItem, MEvValueList)
        Next
        Return Nothing
    End Function
#End Region

    Public ReadOnly Property TableName() As String Implements Sf703ToolsCommon.IMemberItems.TableName
        Get
            Return m_mediscTableName
        End Get
    End Property

    ''' <summary>
    ''' Taken from the enum member's name, so it stays "RecordId" only as long as that member is not
    ''' renamed.
    ''' </summary>
    Public ReadOnly Property IdField() As String Implements Sf703ToolsCommon.IMemberItems.IdField
        Get
            Return EFieldName.RecordId.ToString
        End Get
    End Property

    ''' <summary>
    ''' Nothing becomes False when returned as Boolean. The check compares exact types, so an
    ''' instance of a class derived from MEvDataItem also gives False.
    ''' </summary>
    Public Function IsMemberItem(ByVal obj As Object) As Boolean Implements Sf703ToolsCommon.IMemberItems.IsMemberItem
        If obj Is Nothing Then Return Nothing
        Return GetType(MEvDataItem).Equals(obj.GetType)
    End Function

    ''' <summary>
    ''' Loads on first use. An unknown number is caught and gives Nothing instead of an exception.
    ''' </summary>
    Public Function ItemByDataItemNumber(ByVal intId As Integer) As Sf703ToolsCommon.IMemberItem Implements Sf703ToolsCommon.IMemberItems.ItemByDataItemNumber
        Refresh()
        Try
            Return m_DictionaryByDataItemNumber.Item(intId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as ItemByDataItemNumber, keyed by the table's RecordId.
    ''' </summary>
    Public Function ItemById(ByVal intId As Integer) As Sf703ToolsCommon.IMemberItem Implements Sf703ToolsCommon.IMemberItems.ItemById
        Refresh()
        Try
            Return m_DictionaryById.Item(intId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The reference's BaseRecordId is matched against RecordId, and TryCast yields Nothing if the
    ''' stored item is not an MEvDataItem.
    ''' </summary>
    Public Function ItemByReference(ByVal r As Sf703ToolsCommon.IMEvDataItem) As MEvDataItem
        If r Is Nothing Then Return Nothing
        Return TryCast(ItemById(r.BaseRecordId), MEvDataItem)
    End Function

    ''' <summary>
    ''' This name differs from IdField, which gives "RecordId".
    ''' </summary>
    Public ReadOnly Property ItemIdField() As String Implements Sf703ToolsCommon.IMemberItems.ItemIdField
        Get
            Return "DataItemId"
        End Get
    End Property

    Public ReadOnly Property TypeName() As String Implements Sf703ToolsCommon.IMemberItems.TypeName
        Get
            Return "Machine Event Data Item"
        End Get
    End Property

    Public ReadOnly Property TypeNamePlural() As String Implements Sf703ToolsCommon.IMemberItems.TypeNamePlural
        Get
            Return "Machine Event Data Items"
        End Get
    End Property

End Class
