Namespace MachineEvent
    ''' <summary>
    ''' One value of a session or state list, built from a single table row. The RemoteRequestCommandLabel
    ''' is the text written into the command; Description is what the value lists show.
    ''' </summary>
    Public MustInherit Class ValueBase
        Inherits MdiValue
        Implements PicklistClient

        ''' <summary>
        ''' The same numbers as DataItem.ItemDataTypeIdEnum and the ValueTypeId column of the value
        ''' tables.
        ''' </summary>
        Public Enum ValueDataTypeIdEnum
            TextValue = 0
            IntegerValue = 1
            FloatValue = 2
        End Enum

        ''' <summary>
        ''' Member names equal the column names of the value tables (ME2StateValue, ME2SessionValue).
        ''' </summary>
        Public Enum ColumnEnum
            RecordId
            ListRecordId
            ValueNumber
            ButtonLabel
            ValueLabel
            ButtonIsActive
            OkToModify
            ValueTypeId
            ValueUnit
            OkToRemove
            RoleId
        End Enum

        Private _recordId As Integer = 0
        Private _listRecordId As Integer = 0
        Private _sortPosition As Integer = 0
        Private _description As String = ""
        Private _remoteRequestCommandLabel As String = ""
        Private _isDefault As Boolean = False
        Private _hasData As Boolean = False
        Private _dataTypeId As ValueDataTypeIdEnum = ValueDataTypeIdEnum.TextValue
        Private _dataDescription As String = ""
        Private _dataValuePicklistSelection As PicklistSelection = Nothing

        Protected Sub New(ByVal recordId As Integer, ByVal listRecordId As Integer, ByVal sortPosition As Integer, ByVal description As String, ByVal rrcLabel As String, ByVal isDefault As Boolean, ByVal hasData As Boolean, ByVal dataTypeId As ValueDataTypeIdEnum, ByVal dataDescription As String, ByVal isFixed As Boolean)
            _recordId = recordId
            _listRecordId = listRecordId
            _sortPosition = sortPosition
            _description = description
            _remoteRequestCommandLabel = rrcLabel
            _isDefault = isDefault
            _hasData = hasData
            _dataTypeId = dataTypeId
            _dataDescription = dataDescription
        End Sub

        Public ReadOnly Property RecordId() As Integer
            Get
                Return _recordId
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return RecordId
            End Get
        End Property

        Public ReadOnly Property ListRecordId() As Integer
            Get
                Return _listRecordId
            End Get
        End Property

        Public ReadOnly Property SortPosition() As Integer
            Get
                Return _sortPosition
            End Get
        End Property

        Public ReadOnly Property RemoteRequestCommandLabel() As String
            Get
                Return _remoteRequestCommandLabel
            End Get
        End Property

        Public ReadOnly Property IsDefault() As Boolean
            Get
                Return _isDefault
            End Get
        End Property

        Public ReadOnly Property HasData() As Boolean
            Get
                Return _hasData
            End Get
        End Property

        Public ReadOnly Property DataTypeId() As ValueDataTypeIdEnum
            Get
                Return _dataTypeId
            End Get
        End Property

        Public ReadOnly Property DataDescription() As String
            Get
                Return _dataDescription
            End Get
        End Property

        Public MustOverride ReadOnly Property ValueTypeId() As ValueTypeIdEnum

        ''' <summary>
        ''' Unique over both value tables, for example "K:State:7". It names the value's profile
        ''' section and keys its entered data.
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return String.Format("K:{0}:{1}", ValueTypeId, RecordId)
            End Get
        End Property

        ''' <summary>
        ''' Nothing unless HasData is set; otherwise the data pick list is looked up once and kept.
        ''' </summary>
        Public ReadOnly Property DataValuePicklistSelection() As PicklistSelection
            Get
                If Not HasData Then Return Nothing
                If _dataValuePicklistSelection Is Nothing Then
                    Select Case ValueTypeId
                        Case ValueTypeIdEnum.Session
                            _dataValuePicklistSelection = PicklistSelection.GetPicklist(Me, PicklistClient.ClientTypeEnum.SessionValue)
                        Case ValueTypeIdEnum.State
                            _dataValuePicklistSelection = PicklistSelection.GetPicklist(Me, PicklistClient.ClientTypeEnum.StateValue)
                    End Select
                End If
                Return _dataValuePicklistSelection
            End Get
        End Property

        ''' <summary>
        ''' Same texts as DataItem.ItemDataTypeIdToString.
        ''' </summary>
        Public Function DataTypeIdToString() As String
            Select Case DataTypeId
                Case ValueDataTypeIdEnum.FloatValue
                    Return My.Resources.DataTypeIdNameFloatValue
                Case ValueDataTypeIdEnum.IntegerValue
                    Return My.Resources.DataTypeIdNameIntegerValue
                Case ValueDataTypeIdEnum.TextValue
                    Return My.Resources.DataTypeIdNameTextValue
                Case Else
                    Return String.Format(My.Resources.DataTypeIdNameUnknownValue, DataTypeId)
            End Select
        End Function

        Public Function ToMembershipMember() As ZalvaNix.Membership.Member Implements PicklistClient.ToMembershipMember
            Return Me
        End Function

        ''' <summary>
        ''' Identity is the value type and RecordId, so a value from a fresh load matches the one
        ''' kept in EventData.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As ValueBase = TryCast(obj, ValueBase)
            If other Is Nothing Then Return False
            Return other.ValueTypeId = ValueTypeId AndAlso other.RecordId = RecordId
        End Function

        Public Overrides Function ToString() As String
            Return _description
        End Function
    End Class
End Namespace
