' Holds one machine-event data item definition read from the database: its numbers, names, value
' and identifier types, item-data settings and utilization role. All values are passed once to the
' public constructor and exposed through properties with private setters, so an instance does not
' change after creation and its validity check is computed once and cached. Related objects are
' fetched lazily and cached on first use: an identifier handler chosen by identifier object type,
' the session and state lists found through membership containers, and picklist selections for the
' identifier and the item data. Identity is the record id, which Equals, Id, Key and the interface
' members all use.
Option Strict Off
Option Explicit On

Imports ZalvaNix.Membership
Imports Membership = ZalvaNix.Membership

Namespace MachineEvent

    Public Class DataItem
        Inherits ZalvaNix.Membership.Member
        Implements PicklistClient, Sf703ToolsCommon.IMEvDataItem

#Region "Private Data"

        ''' <summary>
        ''' Database record id, the item's identity for Equals, Id, Key and BaseRecordId; a value of
        ''' 0 makes the item invalid.
        ''' </summary>
        Private _recordId As Integer = 0
        Private _dataItemName As String = ""
        Private _dataItemNumber As Integer = 0
        Private _groupNumber As Integer = 0
        Private _dataItemLabel As String = ""
        Private _valueTypeId As MdiValue.ValueTypeIdEnum = MdiValue.ValueTypeIdEnum.Generic
        Private _requiresIdentifier As Boolean = False
        Private _identifierName As String = ""
        Private _identifierObjectTypeId As IdentifierObjectInterface.TypeIdEnum = IdentifierObjectInterface.TypeIdEnum.None
        Private _dataItemTypeId As DataItemTypeIdEnum = DataItemTypeIdEnum.Singleton
        Private _isModifiable As Boolean = False
        Private _isRemovable As Boolean = False
        Private _identifierObjectModeId As IdentifierObjectInterface.ModeIdEnum = IdentifierObjectInterface.ModeIdEnum.Id
        Private _hasItemData As Boolean = False
        Private _itemDataTypeId As ItemDataTypeIdEnum = ItemDataTypeIdEnum.TextValue
        Private _itemDataDescription As String = ""
        Private _utilizationRoleId As UtilizationRoleIdEnum = UtilizationRoleIdEnum.Information
        ''' <summary>
        ''' Cached result of the IsValid check, meaningful only once Validated is True.
        ''' </summary>
        Private _isValid As Boolean = False
        ''' <summary>
        ''' Set on the first IsValid read so the check runs once per instance.
        ''' </summary>
        Private Validated As Boolean = False
        ''' <summary>
        ''' This field and the four below are lazy caches filled on first access by the matching
        ''' read-only properties; a cache still Nothing after a lookup is looked up again on the
        ''' next access.
        ''' </summary>
        Private _identifierHandler As IdentifierHandlerInterface = Nothing
        Private _sessionList As SessionList = Nothing
        Private _stateList As StateList = Nothing
        Private _picklistSelectionIdentifier As PicklistSelection = Nothing
        Private _picklistSelectionItemData As PicklistSelection = Nothing
#End Region

#Region "Constructor, Properties, Etc."

        ''' <summary>
        ''' Kept private so every instance is built through the full constructor below.
        ''' </summary>
        Private Sub New()
        End Sub


        ''' <summary>
        ''' Copies each argument through the private setters without checking any of them; checking
        ''' happens later in IsValid.
        ''' </summary>
        Public Sub New(ByVal recordId As Integer, _
                       ByVal dataItemName As String, _
                       ByVal dataItemNumber As Integer, _
                       ByVal groupNumber As Integer, _
                       ByVal dataItemLabel As String, _
                       ByVal valueTypeId As MdiValue.ValueTypeIdEnum, _
                       ByVal requiresIdentifier As Boolean, _
                       ByVal identifierName As String, _
                       ByVal identifierObjectTypeId As IdentifierObjectInterface.TypeIdEnum, _
                       ByVal dataItemTypeId As DataItemTypeIdEnum, _
                       ByVal isModifiable As Boolean, _
                       ByVal isRemovable As Boolean, _
                       ByVal identifierObjectModeId As IdentifierObjectInterface.ModeIdEnum, _
                       ByVal hasItemData As Boolean, _
                       ByVal itemDataTypeId As ItemDataTypeIdEnum, _
                       ByVal itemDataDescription As String, _
                       ByVal utilizationRoleId As UtilizationRoleIdEnum)

            Me.RecordId = recordId
            Me.DataItemName = dataItemName
            Me.DataItemNumber = dataItemNumber
            Me.GroupNumber = groupNumber
            Me.DataItemLabel = dataItemLabel
            Me.ValueTypeId = valueTypeId
            Me.RequiresIdentifier = requiresIdentifier
            Me.IdentifierName = identifierName
            Me.IdentifierObjectTypeId = identifierObjectTypeId
            Me.DataItemTypeId = dataItemTypeId
            Me.IsModifiable = isModifiable
            Me.IsRemovable = isRemovable
            Me.IdentifierObjectModeId = identifierObjectModeId
            Me.HasItemData = hasItemData
            Me.ItemDataTypeId = itemDataTypeId
            Me.ItemDataDescription = itemDataDescription
            Me.UtilizationRoleId = utilizationRoleId

        End Sub


        ''' <summary>
        ''' Setters on this and every other property here are private and are used only by the
        ''' constructor, so values are fixed after construction, which is what lets IsValid cache
        ''' its result.
        ''' </summary>
        Public Property RecordId() As Integer
            Get
                Return _recordId
            End Get

            Private Set(ByVal value As Integer)
                _recordId = value
            End Set
        End Property


        Public Property DataItemName() As String
            Get
                Return _dataItemName
            End Get

            Private Set(ByVal value As String)
                _dataItemName = value
            End Set
        End Property


        Public Property DataItemNumber() As Integer
            Get
                Return _dataItemNumber
            End Get

            Private Set(ByVal value As Integer)
                _dataItemNumber = value
            End Set
        End Property


        Public Property GroupNumber() As Integer
            Get
                Return _groupNumber
            End Get

            Private Set(ByVal value As Integer)
                _groupNumber = value
            End Set
        End Property


        Public Property DataItemLabel() As String
            Get
                Return _dataItemLabel
            End Get

            Private Set(ByVal value As String)
                _dataItemLabel = value
            End Set
        End Property


        Public Property ValueTypeId() As MdiValue.ValueTypeIdEnum
            Get
                Return _valueTypeId
            End Get

            Private Set(ByVal value As MdiValue.ValueTypeIdEnum)
                _valueTypeId = value
            End Set
        End Property


        Public Property RequiresIdentifier() As Boolean
            Get
                Return _requiresIdentifier
            End Get

            Private Set(ByVal value As Boolean)
                _requiresIdentifier = value
            End Set
        End Property


        Public Property IdentifierName() As String
            Get
                Return _identifierName
            End Get

            Private Set(ByVal value As String)
                _identifierName = value
            End Set
        End Property


        Public Property IdentifierObjectTypeId() As IdentifierObjectInterface.TypeIdEnum
            Get
                Return _identifierObjectTypeId
            End Get

            Private Set(ByVal value As IdentifierObjectInterface.TypeIdEnum)
                _identifierObjectTypeId = value
            End Set
        End Property


        Public Property DataItemTypeId() As DataItemTypeIdEnum
            Get
                Return _dataItemTypeId
            End Get

            Private Set(ByVal value As DataItemTypeIdEnum)
                _dataItemTypeId = value
            End Set
        End Property


        Public Property IsModifiable() As Boolean
            Get
                Return _isModifiable
            End Get

            Private Set(ByVal value As Boolean)
                _isModifiable = value
            End Set
        End Property


        Public Property IsRemovable() As Boolean
            Get
                Return _isRemovable
            End Get

            Private Set(ByVal value As Boolean)
                _isRemovable = value
            End Set
        End Property


        Public Property IdentifierObjectModeId() As IdentifierObjectInterface.ModeIdEnum
            Get
                Return _identifierObjectModeId
            End Get

            Private Set(ByVal value As IdentifierObjectInterface.ModeIdEnum)
                _identifierObjectModeId = value
            End Set
        End Property


        Public Property HasItemData() As Boolean
            Get
                Return _hasItemData
            End Get

            Private Set(ByVal value As Boolean)
                _hasItemData = value
            End Set
        End Property


        Public Property ItemDataTypeId() As ItemDataTypeIdEnum
            Get
                Return _itemDataTypeId
            End Get

            Private Set(ByVal value As ItemDataTypeIdEnum)
                _itemDataTypeId = value
            End Set
        End Property

        ''' <summary>
        ''' Maps ItemDataTypeId to a display name from the application resources; a value outside
        ''' the three enum members is passed as the format argument of the unknown-value resource,
        ''' so a stored type of 7 is reported using the number 7.
        ''' </summary>
        Public Function ItemDataTypeIdToString() As String
            Select Case ItemDataTypeId
                Case ItemDataTypeIdEnum.FloatValue
                    Return My.Resources.DataTypeIdNameFloatValue

                Case ItemDataTypeIdEnum.IntegerValue
                    Return My.Resources.DataTypeIdNameIntegerValue

                Case ItemDataTypeIdEnum.TextValue
                    Return My.Resources.DataTypeIdNameTextValue

                Case Else
                    Return String.Format(My.Resources.DataTypeIdNameUnknownValue, ItemDataTypeId)
            End Select
        End Function

        Public Property ItemDataDescription() As String
            Get
                Return _itemDataDescription
            End Get

            Private Set(ByVal value As String)
                _itemDataDescription = value
            End Set
        End Property


        Public Property UtilizationRoleId() As UtilizationRoleIdEnum
            Get
                Return _utilizationRoleId
            End Get

            Private Set(ByVal value As UtilizationRoleIdEnum)
                _utilizationRoleId = value
            End Set
        End Property

        ''' <summary>
        ''' Gives a display text for the utilization role only when ValueTypeId is Session; for any
        ''' other value type it returns an empty string whatever the role. Three roles get fixed
        ''' texts, Information and Production return their enum names, and a role number outside the
        ''' enum gives an empty string. Example: a Session item with role 3 gives "Planned Break",
        ''' while the same role on a Generic item gives "".
        ''' </summary>
        Public ReadOnly Property UtilizationRoleDescription() As String
            Get
                Select Case Me.ValueTypeId
                    Case MdiValue.ValueTypeIdEnum.Session
                        Select Case UtilizationRoleId
                            Case UtilizationRoleIdEnum.InterruptProduction
                                Return "Interrupt Production"

                            Case UtilizationRoleIdEnum.NotScheduledForWork
                                Return "Not Scheduled"

                            Case UtilizationRoleIdEnum.PlannedDowntime
                                Return "Planned Break"

                            Case UtilizationRoleIdEnum.Information, _
                                 UtilizationRoleIdEnum.Production
                                Return UtilizationRoleId.ToString()

                            Case Else
                                Return ""

                        End Select

                    Case Else
                        Return ""

                End Select

            End Get
        End Property


        ''' <summary>
        ''' Checks, in order, a nonzero RecordId, a nonempty DataItemName and, only when HasItemData
        ''' is True, a nonempty ItemDataDescription; later checks are skipped once one fails.
        ''' Example: RecordId 12, name "Spindle", HasItemData True and description "" gives False,
        ''' while the same item with HasItemData False gives True. DataItems.Refresh keeps only
        ''' items for which this is True.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                ' The result is computed once and reused, which holds because no property can
                ' change after construction.
                If Not Validated Then
                    Validated = True
                    _isValid = RecordId <> 0
                    If _isValid Then _isValid = DataItemName.Length > 0
                    If _isValid Then
                        If HasItemData Then
                            _isValid = ItemDataDescription.Length > 0
                        End If
                    End If
                End If
                Return _isValid
            End Get
        End Property


        Public Overrides Function ToString() As String
            Return DataItemName
        End Function


        ''' <summary>
        ''' Two items are equal when both are DataItem instances with the same RecordId, whatever
        ''' their other values, so an item from an earlier load matches its reloaded copy; Nothing
        ''' or any other type gives False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As DataItem = TryCast(obj, DataItem)

            If other Is Nothing Then
                Return False
            End If

            Return (other.RecordId = RecordId)
        End Function


        ''' <summary>
        ''' Returns Nothing when the item has no identifier object type. Otherwise the handler is
        ''' resolved on first access and cached; only the User and DncFile types resolve to a shared
        ''' collection from GlobalData.MyData, and for other types the lookup gives Nothing and is
        ''' repeated on each access.
        ''' </summary>
        Public ReadOnly Property IdentifierHandler() As IdentifierHandlerInterface
            Get
                If IdentifierObjectTypeId = IdentifierObjectInterface.TypeIdEnum.None Then
                    Return Nothing
                End If

                If _identifierHandler Is Nothing Then
                    _identifierHandler = CreateIdentifierHandler(IdentifierObjectTypeId)
                End If

                Return _identifierHandler
            End Get
        End Property

        ''' <summary>
        ''' The handlers returned are the global Users and DncFiles collections themselves, not new
        ''' objects.
        ''' </summary>
        Private Function CreateIdentifierHandler(ByVal enmTypeId As IdentifierObjectInterface.TypeIdEnum) As IdentifierHandlerInterface
            Select Case enmTypeId
                Case IdentifierObjectInterface.TypeIdEnum.User
                    Return GlobalData.MyData.Users

                Case IdentifierObjectInterface.TypeIdEnum.DncFile
                    Return GlobalData.MyData.DncFiles

                Case Else
                    Return Nothing
            End Select
        End Function


        ''' <summary>
        ''' Looks up the session list this item belongs to through the SessionListDataItem
        ''' membership and caches it; if no container is found or the first one is not a
        ''' SessionList, Nothing is returned and the lookup runs again on the next read.
        ''' </summary>
        Public ReadOnly Property SessionList() As SessionList
            Get
                If _sessionList Is Nothing Then
                    _sessionList = TryCast(GetValueList(Membership.Membership.Create(Membership.Membership.TypeIdEnum.SessionListDataItem)), SessionList)
                End If

                Return _sessionList
            End Get
        End Property

        ''' <summary>
        ''' Same lookup and caching as SessionList, using the StateListDataItem membership and
        ''' casting to StateList.
        ''' </summary>
        Public ReadOnly Property StateList() As StateList
            Get
                If _stateList Is Nothing Then
                    _stateList = TryCast(GetValueList(Membership.Membership.Create(Membership.Membership.TypeIdEnum.StateListDataItem)), StateList)
                End If

                Return _stateList
            End Get
        End Property

        ''' <summary>
        ''' User and DncFile identifiers get no picklist because those two types are the ones served
        ''' by IdentifierHandler; every other type, None included, gets a picklist for the
        ''' DataItemIdentifier client type, created on first access and cached.
        ''' </summary>
        ReadOnly Property PicklistSelectionIdentifier() As PicklistSelection
            Get
                Select Case Me.IdentifierObjectTypeId
                    Case IdentifierObjectInterface.TypeIdEnum.User, _
                         IdentifierObjectInterface.TypeIdEnum.DncFile
                        Return Nothing

                    Case Else
                        If _picklistSelectionIdentifier Is Nothing Then _picklistSelectionIdentifier = PicklistSelection.GetPicklist(Me, PicklistClient.ClientTypeEnum.DataItemIdentifier)
                        Return _picklistSelectionIdentifier
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Only items with HasItemData get an item-data picklist, created on first access with the
        ''' DataItemItemData client type and cached; all others get Nothing.
        ''' </summary>
        ReadOnly Property PicklistSelectionItemData() As PicklistSelection
            Get
                If Me.HasItemData Then
                    If _picklistSelectionItemData Is Nothing Then _picklistSelectionItemData = PicklistSelection.GetPicklist(Me, PicklistClient.ClientTypeEnum.DataItemItemData)
                    Return _picklistSelectionItemData
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the first member container of the given membership that holds this item, cast to
        ''' ValueList. It returns Nothing when the membership is Nothing, when there are no
        ''' containers, or when the first one is not a ValueList. The containers are refreshed
        ''' before counting, and only index 0 is used when several exist.
        ''' </summary>
        Private Function GetValueList(ByVal listMembership As Membership.Membership) As ValueList
            If listMembership Is Nothing Then
                Return Nothing
            End If

            Dim containers As MemberContainers = listMembership.MemberContainers(Me)

            If containers Is Nothing Then
                Return Nothing
            End If

            containers.Refresh()

            If containers.Count = 0 Then
                Return Nothing
            End If

            Return TryCast(containers(0), ValueList)
        End Function

        ''' <summary>
        ''' The membership base id is the database record id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return RecordId
            End Get
        End Property

        ''' <summary>
        ''' Id in a fixed "K:" form, so RecordId 42 gives "K:42".
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return String.Format("K:{0}", Id)
            End Get
        End Property

        ''' <summary>
        ''' Returns this same instance, since DataItem already derives from Member.
        ''' </summary>
        Public Function ToMembershipMember() As ZalvaNix.Membership.Member Implements PicklistClient.ToMembershipMember
            Return Me
        End Function

        ''' <summary>
        ''' This and the two properties below expose the record id, name and number under the names
        ''' the IMEvDataItem interface requires.
        ''' </summary>
        Public ReadOnly Property BaseRecordId() As Integer Implements Sf703ToolsCommon.IMEvDataItem.BaseRecordId
            Get
                Return RecordId
            End Get
        End Property

        Public ReadOnly Property BaseDataItemName() As String Implements Sf703ToolsCommon.IMEvDataItem.BaseDataItemName
            Get
                Return DataItemName
            End Get
        End Property

        Public ReadOnly Property BaseDataItemNumber() As Integer Implements Sf703ToolsCommon.IMEvDataItem.BaseDataItemNumber
            Get
                Return DataItemNumber
            End Get
        End Property

#End Region

#Region "Enums"

        ''' <summary>
        ''' Stored in DataItemTypeId; nothing in this class acts on the difference between the two
        ''' values.
        ''' </summary>
        Public Enum DataItemTypeIdEnum
            Singleton   'Used when the data item can have only one value
            Collection  'Used when the data item can have many values
        End Enum


        ''' <summary>
        ''' Refresh converts the stored database number straight into this enum, so these values
        ''' must match the numbers kept in the ItemDataTypeId column.
        ''' </summary>
        Public Enum ItemDataTypeIdEnum
            TextValue = 0    ' The ItemDataValue is text
            IntegerValue = 1    ' The ItemDataValue is an integer -i.e., Int32
            FloatValue = 2    ' The ItemDataValue is a floating point number - e.g., Single or Double
        End Enum


        Public Enum UtilizationRoleIdEnum  'Used only when MDIValue is set to 'Session'
            Information = 0  ' The data item is used for information - This does not impact production, etc.
            Production = 1  ' The data item is used to track production
            InterruptProduction = 2  ' The data item is used to track an interruption to normal production
            PlannedDowntime = 3  ' The data item is used to track planned downtime
            NotScheduledForWork = 4  ' The data item is used to track a time when the line is not scheduled for work
        End Enum

#End Region

    End Class    ' Class DataItem

End Namespace
