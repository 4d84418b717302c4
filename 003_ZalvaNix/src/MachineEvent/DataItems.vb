' Loads every data item definition from the ME2DataItem table into a list ordered by name, keeping
' a dictionary keyed by record id alongside it. Refresh empties both, reads each row, maps its
' columns to DataItem constructor arguments by name, and adds only valid items to both
' collections, so the list and the dictionary stay in step. An error during the load is shown in a
' message box and leaves both collections empty. The class also supplies the table and field names
' for the Membership members interface and opens the selection window through Choose.
Option Strict Off
Option Explicit On

Imports ZalvaNix.Membership
Imports Membership = ZalvaNix.Membership

Namespace MachineEvent

    Public Class DataItems
        Inherits List(Of DataItem)
        Implements Membership.Members

#Region "Private Data"

        Private Const _tableName As String = "ME2DataItem"
        Private Const _dataItemIdName As String = "DataItemId"
        Private _byId As New DataItemsById

#End Region

#Region "Constructor, Properties, Etc."

        ''' <summary>
        ''' Private so instances come from Create, which loads the data before returning the list.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Create() As DataItems
            Dim newDataItems As New DataItems

            newDataItems.Refresh()

            Return newDataItems
        End Function

        Public ReadOnly Property ById() As DataItemsById
            Get
                Return _byId
            End Get
        End Property

        ''' <summary>
        ''' Shows the selection window modally with this list and the current item as default, then
        ''' takes the window's choice before closing it; the window reloads this list when it loads,
        ''' so the returned item comes from the fresh data.
        ''' </summary>
        Public Function Choose(ByVal mw As MainWindow, ByVal currentDataItem As DataItem) As DataItem
            Dim selectWindow As New DataItemSelectWindow(mw, currentDataItem, Me)

            selectWindow.ShowDialog()
            Choose = selectWindow.SelectedDataItem

            selectWindow.Close()
            selectWindow = Nothing
        End Function

#End Region

#Region "Members: Refresh, Remove, Etc."

        ''' <summary>
        ''' Declared Shadows, not Overrides, so this version, which also empties ById, runs only
        ''' when called through a DataItems reference; Refresh and its error handlers call it to
        ''' empty both collections together.
        ''' </summary>
        Public Shadows Sub Clear()
            MyBase.Clear()
            ById.Clear()
        End Sub

        ''' <summary>
        ''' Starts by clearing, so a load never mixes stale items with new ones.
        ''' </summary>
        Public Sub Refresh()
            Clear()

            ' Disposed in the Finally block below; the data adapter opens and closes the
            ' connection itself during Fill.
            Dim dbConnection As New System.Data.OleDb.OleDbConnection( _
             GlobalData.MyRoot.Configuration.DbConfig.ConnectionString(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
            Try

                Dim strSql As String = _
                        String.Format(
                         "SELECT * FROM [{0}] ORDER BY [{1}]", _
                         TableName, ColumnEnum.DataItemName.ToString())

                Dim adapter As System.Data.OleDb.OleDbDataAdapter
                adapter = New System.Data.OleDb.OleDbDataAdapter(strSql, dbConnection)

                Using adapter
                    Dim itemDataSet As DataSet

                    itemDataSet = New DataSet
                    Using itemDataSet
                        Try
                            adapter.Fill(itemDataSet)

                            ' Each row starts from the same defaults as DataItem's fields, so a
                            ' missing column or a DBNull value keeps the default.
                            For Each row As DataRow In itemDataSet.Tables(0).Rows
                                Dim recordId As Integer = 0
                                Dim dataItemName As String = ""
                                Dim dataItemNumber As Integer = 0
                                Dim groupNumber As Integer = 0
                                Dim dataItemLabel As String = ""
                                Dim valueTypeId As MdiValue.ValueTypeIdEnum = MdiValue.ValueTypeIdEnum.Generic
                                Dim requiresIdentifier As Boolean = False
                                Dim identifierName As String = ""
                                Dim identifierObjectTypeId As IdentifierObjectInterface.TypeIdEnum = IdentifierObjectInterface.TypeIdEnum.None
                                Dim dataitemTypeId As DataItem.DataItemTypeIdEnum = DataItem.DataItemTypeIdEnum.Singleton
                                Dim isModifiable As Boolean = False
                                Dim isRemovable As Boolean = False
                                Dim identifierObjectModeId As IdentifierObjectInterface.ModeIdEnum = IdentifierObjectInterface.ModeIdEnum.Id
                                Dim hasItemData As Boolean = False
                                Dim itemDataTypeId As DataItem.ItemDataTypeIdEnum = DataItem.ItemDataTypeIdEnum.TextValue
                                Dim itemDataDescription As String = ""
                                Dim utilizationRoleId As DataItem.UtilizationRoleIdEnum = DataItem.UtilizationRoleIdEnum.Information

                                ' Matches each result column to a ColumnEnum name ignoring case,
                                ' so a column named "okToModify" feeds OkToModify; columns with no
                                ' matching name are ignored.
                                For Each column As DataColumn In itemDataSet.Tables(0).Columns
                                    For Each columnId As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                                        If columnId.ToString().Equals(column.ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                                            Dim dataColumnValue As Object = row(column)

                                            If Not (dataColumnValue.Equals(DBNull.Value)) Then
                                                Select Case columnId
                                                    Case ColumnEnum.RecordId
                                                        ' Option Strict Off lets Object values convert
                                                        ' implicitly to the numeric, Boolean and enum
                                                        ' locals; a value that cannot convert throws, and
                                                        ' the Catch below then aborts the whole load.
                                                        recordId = dataColumnValue

                                                    Case ColumnEnum.DataItemName
                                                        dataItemName = dataColumnValue.ToString()

                                                    Case ColumnEnum.DataItemNumber
                                                        dataItemNumber = dataColumnValue

                                                    Case ColumnEnum.GroupNumber
                                                        groupNumber = dataColumnValue

                                                    Case ColumnEnum.DataItemLabel
                                                        dataItemLabel = dataColumnValue.ToString()

                                                    Case ColumnEnum.ValueTypeId
                                                        valueTypeId = dataColumnValue

                                                    Case ColumnEnum.RequiresIdentifier
                                                        requiresIdentifier = dataColumnValue

                                                    Case ColumnEnum.IdentifierName
                                                        identifierName = dataColumnValue.ToString()

                                                    Case ColumnEnum.IdentifierObjectTypeId
                                                        identifierObjectTypeId = dataColumnValue

                                                    Case ColumnEnum.DataItemTypeId
                                                        dataitemTypeId = dataColumnValue

                                                    ' The OkToModify and OkToRemove columns feed
                                                    ' IsModifiable and IsRemovable.
                                                    Case ColumnEnum.OkToModify
                                                        isModifiable = dataColumnValue

                                                    Case ColumnEnum.OkToRemove
                                                        isRemovable = dataColumnValue

                                                    Case ColumnEnum.IdentifierObjectModeId
                                                        identifierObjectModeId = dataColumnValue

                                                    Case ColumnEnum.HasItemData
                                                        hasItemData = dataColumnValue

                                                    Case ColumnEnum.ItemDataTypeId
                                                        itemDataTypeId = dataColumnValue

                                                    Case ColumnEnum.ItemDataDescription
                                                        itemDataDescription = dataColumnValue.ToString()

                                                    Case ColumnEnum.UtilizationRoleId
                                                        utilizationRoleId = dataColumnValue

                                                End Select    ' Select Case columnId
                                            End If    ' If Not (dataColumnValue.Equals(DBNull.Value)) Then
                                        End If    ' If columnId.ToString().Equals(column.ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                                    Next    ' For Each columnId As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                                Next  ' For Each column As DataColumn In itemDataSet.Tables(0).Columns

                                Dim newDataItem As New DataItem(recordId, _
                                                                dataItemName, _
                                                                dataItemNumber, _
                                                                groupNumber, _
                                                                dataItemLabel, _
                                                                valueTypeId, _
                                                                requiresIdentifier, _
                                                                identifierName, _
                                                                identifierObjectTypeId, _
                                                                dataitemTypeId, _
                                                                isModifiable, _
                                                                isRemovable, _
                                                                identifierObjectModeId, _
                                                                hasItemData, _
                                                                itemDataTypeId, _
                                                                itemDataDescription, _
                                                                utilizationRoleId)

                                ' Rows failing IsValid, such as a RecordId of 0 or an empty name,
                                ' are skipped without notice. A repeated RecordId makes ById.Add
                                ' throw, which empties the whole collection.
                                If newDataItem.IsValid Then

                                    Add(newDataItem)
                                    ById.Add(newDataItem.Id, newDataItem)

                                End If    ' if newDataItem.IsValid

                            Next    ' For Each row As DataRow In itemDataSet.Tables(0).Rows
                        Catch exc As Exception
                            ' Shows the full exception text and then clears, so callers see an
                            ' empty list rather than a partial one.
                            System.Windows.MessageBox.Show(exc.ToString())
                            Clear()
                        End Try
                    End Using
                End Using

            Catch exc As Exception
                System.Windows.MessageBox.Show(exc.ToString)
                Clear()
            Finally
                If Not (dbConnection Is Nothing) Then
                    dbConnection.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Accepts only non-Nothing DataItem instances.
        ''' </summary>
        Public Function IsValidMember(ByVal member As Object) As Boolean Implements Membership.Members.IsValidMember
            If member Is Nothing Then
                Return False
            End If

            Return (TypeOf (member) Is DataItem)
        End Function

        ''' <summary>
        ''' Returns "RecordId", the same ColumnEnum name Refresh uses to read the id column.
        ''' </summary>
        Public ReadOnly Property IdFieldName() As String Implements Membership.Members.IdFieldName
            Get
                Return ColumnEnum.RecordId.ToString()
            End Get
        End Property

        Public ReadOnly Property MemberIdFieldName() As String Implements Membership.Members.MemberIdFieldName
            Get
                Return _dataItemIdName
            End Get
        End Property

        Public ReadOnly Property TableName() As String Implements Membership.Members.TableName
            Get
                Return _tableName
            End Get
        End Property

#End Region

#Region "Data Item Methods"

        ''' <summary>
        ''' Member names must equal the table's column names, compared ignoring case, because
        ''' Refresh matches columns by the ToString of these values; renaming a member stops that
        ''' column from loading.
        ''' </summary>
        Private Enum ColumnEnum
            RecordId
            DataItemName
            DataItemNumber
            GroupNumber
            DataItemLabel
            ValueTypeId
            RequiresIdentifier
            IdentifierName
            IdentifierObjectTypeId
            DataItemTypeId
            OkToModify
            OkToRemove
            IdentifierObjectModeId
            HasItemData
            ItemDataTypeId
            ItemDataDescription
            UtilizationRoleId
        End Enum

        ''' <summary>
        ''' Returns Nothing for an unknown id, because the dictionary's missing-key exception is
        ''' caught.
        ''' </summary>
        Public Function ItemById(ByVal intId As Integer) As DataItem
            Try
                Return Me.ById.Item(intId)
            Catch exc As Exception
                Return Nothing
            End Try
        End Function

#End Region

#Region "Enumerations and Icollections"

        ''' <summary>
        ''' Maps record id to item; Refresh fills it alongside the list and Clear empties it.
        ''' </summary>
        Public Class DataItemsById
            Inherits Dictionary(Of Integer, DataItem)
        End Class


        Public Enum StandardDataItemEnum
            Run = -1
        End Enum

        ''' <summary>
        ''' Default id for the monitor status data item, set to Run, whose value is -1.
        ''' </summary>
        Public Const [MonitorStatusDataItemDefaultId] As StandardDataItemEnum = StandardDataItemEnum.Run

#End Region

    End Class    ' Class DataItems

End Namespace    ' Namespace ZalvaNix.MachineEvent
