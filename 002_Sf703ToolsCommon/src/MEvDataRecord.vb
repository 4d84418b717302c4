' Holds one row of the MachEv2 machine-event table, loads it from an OleDb reader, and renders it
' as indented text for display. ReadFromDataRecord walks the columns of the reader's current row
' and matches each column name against EFieldId. It copies each non-null value into a mostly
' private-set property or into the nested Value, ElapsedTime, IdleTime, AdjustedIdle and
' AdjustedRun objects, and anything not matched keeps its declared default. FormatForDisplay reads
' those properties, uses a shared FormatContext so the identifier is printed once, and pulls
' related start and mark records from the global machine event handler.
Imports System.Data.OleDb
''' <summary>
''' ChtDataRecord members FormatForDisplay and Key are overridden below. Both constructors are
''' private, so code outside this class can obtain records only through the shared
''' ReadFromDataRecord overloads.
''' </summary>
Public Class MEvDataRecord
    Inherits ChtDataRecord

    'The base data source table name is now called 
    ' MachEv2 and defined in WorkData so that it is also defined in MonData.
    '
    Friend Const mescTableName As String = "MachEv2"


    ''' <summary>
    ''' Most properties here have a private setter, so their values are assigned only by code in
    ''' this class, chiefly ReadFromDataRecord. A column that is absent or DBNull leaves the field
    ''' at the default shown on its declaration, here 0.
    ''' </summary>
    Private _intId As Integer = 0
    Public Property Id As Integer
        Get
            Return _intId
        End Get
        Private Set(Value As Integer)
            _intId = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigned only by the four-argument ReadFromDataRecord overload, and only when the record
    ''' passed there is a Session-type value with the SessionMark role; in every other case it stays
    ''' Nothing.
    ''' </summary>
    Private _PreviousMark As MEvDataRecord = Nothing
    ' Mark data type is assigned if this record is a mark and this parameter is the record that immediately preceded this record. 
    ' The user can cancel marks in edit mode when the most recent mark is highlighted. The cancel code is more efficient if the record it is associated with
    ' has PreviousMark pointing to the record that immediately preceded this mark record.
    ' The most important use of this pointer is to allow MEvMark to efficiently determine both activity start times and Interrupts.
    '
    Public Property PreviousMark As MEvDataRecord
        Get
            Return _PreviousMark
        End Get
        Private Set(Value As MEvDataRecord)
            _PreviousMark = Value
        End Set
    End Property

    Private _intDataItemNumber As Integer = 0
    Public Property DataItemNumber As Integer
        Get
            Return _intDataItemNumber
        End Get
        Private Set(Value As Integer)
            _intDataItemNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' String setters such as this one trim leading and trailing white space, so "  Drill 1 " is
    ''' stored as "Drill 1". RawData, IdentifierObjectId, UtilizationRoleName, EditStatusDescription
    ''' and the edited-by and suppressed-by user names store their text untouched.
    ''' </summary>
    Private _strDataItemName As String = ""
    Public Property DataItemName As String
        Get
            Return _strDataItemName
        End Get
        Private Set(Value As String)
            _strDataItemName = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Set by the private constructor from the data item passed to ReadFromDataRecord.
    ''' FormatForDisplay tests it for Nothing and reads its Properties.RequiresIdentifier to decide
    ''' whether an identifier line is shown.
    ''' </summary>
    Private _DataItemObject As MEvDataItem = Nothing
    Public Property DataItemObject As MEvDataItem
        Get
            Return _DataItemObject
        End Get
        Private Set(Value As MEvDataItem)
            _DataItemObject = Value
        End Set
    End Property

    Private _intGroupNumber As Integer = 0
    Public Property GroupNumber As Integer
        Get
            Return _intGroupNumber
        End Get
        Private Set(Value As Integer)
            _intGroupNumber = Value
        End Set
    End Property

    Private _strGroupName As String = ""
    Public Property GroupName As String
        Get
            Return _strGroupName
        End Get
        Private Set(Value As String)
            _strGroupName = Value.Trim
        End Set
    End Property

    Private _intWorkstationId As Integer = 0
    Public Property WorkstationId As Integer
        Get
            Return _intWorkstationId
        End Get
        Private Set(Value As Integer)
            _intWorkstationId = Value
        End Set
    End Property

    Private _strWorkstationName As String = ""
    Public Property WorkstationName As String
        Get
            Return _strWorkstationName
        End Get
        Private Set(Value As String)
            _strWorkstationName = Value.Trim
        End Set
    End Property

    Private _intProgramId As Integer = 0
    Public Property ProgramId As Integer
        Get
            Return _intProgramId
        End Get
        Private Set(Value As Integer)
            _intProgramId = Value
        End Set
    End Property

    Private _strProgramName As String = ""
    Public Property ProgramName As String
        Get
            Return _strProgramName
        End Get
        Private Set(Value As String)
            _strProgramName = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Meaningful only when HasStartTime is True. The reader sets both together when the
    ''' ProgramStartTime column is non-null; otherwise this stays at the Date default.
    ''' </summary>
    Private _dtmProgramStartTime As Date
    Public Property ProgramStartTime() As Date
        Get
            Return Me._dtmProgramStartTime
        End Get
        Private Set(ByVal value As Date)
            Me._dtmProgramStartTime = value
        End Set
    End Property

    Private _blnHasStartTime As Boolean = False
    Public Property HasStartTime() As Boolean
        Get
            Return Me._blnHasStartTime
        End Get
        Private Set(ByVal value As Boolean)
            Me._blnHasStartTime = value
        End Set
    End Property

    Private _intSequenceNumber As Integer = 0
    Public Property SequenceNumber As Integer
        Get
            Return _intSequenceNumber
        End Get
        Private Set(Value As Integer)
            _intSequenceNumber = Value
        End Set
    End Property

    Private _ConnectionDataItemCode As Integer = 0
    Public Property ConnectionDataItemCode As Integer
        Get
            Return _ConnectionDataItemCode
        End Get
        Private Set(Value As Integer)
            _ConnectionDataItemCode = Value
        End Set
    End Property

    Private _intConnectionId As Integer = 0
    Public Property ConnectionId As Integer
        Get
            Return _intConnectionId
        End Get
        Private Set(Value As Integer)
            _intConnectionId = Value
        End Set
    End Property

    Private _strConnectionName As String = ""
    Public Property ConnectionName As String
        Get
            Return _strConnectionName
        End Get
        Private Set(Value As String)
            _strConnectionName = Value.Trim
        End Set
    End Property

    Private _strRawData As String = ""
    Public Property RawData As String
        Get
            Return _strRawData
        End Get
        Private Set(Value As String)
            _strRawData = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded together with DateTimeStampExists, which is the only way to tell a real stamp from
    ''' the Date default. FormatForDisplay prints this stamp on the Time line of a session mark.
    ''' </summary>
    Private _dtmDateTimeStamp As Date
    Public Property DateTimeStamp As Date
        Get
            Return _dtmDateTimeStamp
        End Get
        Private Set(Value As Date)
            _dtmDateTimeStamp = Value
        End Set
    End Property

    Private _blnDateTimeStampExists As Boolean = False
    Public Property DateTimeStampExists As Boolean
        Get
            Return _blnDateTimeStampExists
        End Get
        Private Set(Value As Boolean)
            _blnDateTimeStampExists = Value
        End Set
    End Property

    ''' <summary>
    ''' DateOnly and TimeOnly come from their own columns and are not derived from DateTimeStamp in
    ''' this class, so each reflects only what its column held.
    ''' </summary>
    Private _dtmDateOnly As Date
    Public Property DateOnly As Date
        Get
            Return _dtmDateOnly
        End Get
        Private Set(Value As Date)
            _dtmDateOnly = Value
        End Set
    End Property

    Private _dtmTimeOnly As Date
    Public Property TimeOnly As Date
        Get
            Return _dtmTimeOnly
        End Get
        Private Set(Value As Date)
            _dtmTimeOnly = Value
        End Set
    End Property

    Private _intOperatorId As Integer = 0
    Public Property OperatorId As Integer
        Get
            Return _intOperatorId
        End Get
        Private Set(Value As Integer)
            _intOperatorId = Value
        End Set
    End Property

    Private _strOperatorName As String = ""
    Public Property OperatorName As String
        Get
            Return _strOperatorName
        End Get
        Private Set(Value As String)
            _strOperatorName = Value.Trim
        End Set
    End Property

    Private _strIdentifierName As String = ""
    Public Property IdentifierName As String
        Get
            Return _strIdentifierName
        End Get
        Private Set(Value As String)
            _strIdentifierName = Value.Trim
        End Set
    End Property

    Private _strIdentifierValue As String = ""
    Public Property IdentifierValue As String
        Get
            Return _strIdentifierValue
        End Get
        Private Set(Value As String)
            _strIdentifierValue = Value.Trim
        End Set
    End Property

    Private _strIdentifierObjectType As String = ""
    Public Property IdentifierObjectType As String
        Get
            Return _strIdentifierObjectType
        End Get
        Private Set(Value As String)
            _strIdentifierObjectType = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Defaults to NotValidatable. FormatForDisplay prints the identifier value only for Valid and
    ''' prints "[none]" for every other status, this default included.
    ''' </summary>
    Private _enmIdentifierStatusId As MEvConstants.EMEvIdentifierStatusId = MEvConstants.EMEvIdentifierStatusId.NotValidatable
    Public Property IdentifierStatusId As MEvConstants.EMEvIdentifierStatusId
        Get
            Return _enmIdentifierStatusId
        End Get
        Private Set(Value As MEvConstants.EMEvIdentifierStatusId)
            _enmIdentifierStatusId = Value
        End Set
    End Property

    Private _strIdentifierStatusDescription As String = ""
    Public Property IdentifierStatusDescription As String
        Get
            Return _strIdentifierStatusDescription
        End Get
        Private Set(Value As String)
            _strIdentifierStatusDescription = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, this setter is public, so code outside the class can change the
    ''' object type id after loading. The reader assigns it from an integer column.
    ''' </summary>
    Private _identifierObjectTypeId As MEvConstants.EMEvIdentifierObjectTypeId = MEvConstants.EMEvIdentifierObjectTypeId.None
    Public Property IdentifierObjectTypeId() As MEvConstants.EMEvIdentifierObjectTypeId
        Get
            Return Me._identifierObjectTypeId
        End Get
        Set(ByVal value As MEvConstants.EMEvIdentifierObjectTypeId)
            Me._identifierObjectTypeId = value
        End Set
    End Property

    Private _strIdentifierObjectId As String = ""
    Public Property IdentifierObjectId As String
        Get
            Return _strIdentifierObjectId
        End Get
        Private Set(Value As String)
            _strIdentifierObjectId = Value
        End Set
    End Property

    Private _strIdentifierObjectName As String = ""
    Public Property IdentifierObjectName As String
        Get
            Return _strIdentifierObjectName
        End Get
        Private Set(Value As String)
            _strIdentifierObjectName = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Derived, not read: set to True when the trimmed IdentifierObjectName is non-empty, so a
    ''' column holding only spaces yields False.
    ''' </summary>
    Private _blnHasIdentifierObjectName As Boolean = False
    Public Property HasIdentifierObjectName As Boolean
        Get
            Return _blnHasIdentifierObjectName
        End Get
        Private Set(Value As Boolean)
            _blnHasIdentifierObjectName = Value
        End Set
    End Property

    Private _strIdentifierObjectVersion As String = ""
    Public Property IdentifierObjectVersion As String
        Get
            Return _strIdentifierObjectVersion
        End Get
        Private Set(Value As String)
            _strIdentifierObjectVersion = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Same rule as HasIdentifierObjectName, applied to the trimmed version text. FormatForDisplay
    ''' adds a Version line only when this is True and the identifier is Valid.
    ''' </summary>
    Private _blnHasIdentifierObjectVersion As Boolean = False
    Public Property HasIdentifierObjectVersion As Boolean
        Get
            Return _blnHasIdentifierObjectVersion
        End Get
        Private Set(Value As Boolean)
            _blnHasIdentifierObjectVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is read-only, but the object it returns is mutable. ReadFromDataRecord writes
    ''' the Value* columns straight into its public fields, and each record gets its own instance at
    ''' construction.
    ''' </summary>
    Private _Value As New MEvDataRecordValue
    Public ReadOnly Property Value As MEvDataRecordValue
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' Filled from the IdleIsAdjusted, IdleAdjustValue, IdleAdjustSeconds, IdleAdjustDays and
    ''' IdleAdjustDayFraction columns; AdjustedRun below takes the matching Run* columns in the same
    ''' way.
    ''' </summary>
    Private _adjustedIdle As New MEvAdjustedTime
    Public ReadOnly Property AdjustedIdle As MEvAdjustedTime
        Get
            Return _adjustedIdle
        End Get
    End Property

    Private _adjustedRun As New MEvAdjustedTime
    Public ReadOnly Property AdjustedRun As MEvAdjustedTime
        Get
            Return _adjustedRun
        End Get
    End Property

    ''' <summary>
    ''' Loaded from ElapsedTimeStartTime and ElapsedTimeTotalSeconds through the MEvTimeSpan update
    ''' methods. Its days and fraction-of-day values are computed from the seconds rather than read,
    ''' which is why the reader ignores those two columns.
    ''' </summary>
    Private _ElapsedTime As New MEvTimeSpan
    Public ReadOnly Property ElapsedTime As MEvTimeSpan
        Get
            Return _ElapsedTime
        End Get
    End Property

    ''' <summary>
    ''' Returned by Key, so records with equal serial numbers share a key. Like other text here, it
    ''' is stored trimmed.
    ''' </summary>
    Private _strSerialNumber As String = ""
    Public Property SerialNumber As String
        Get
            Return _strSerialNumber
        End Get
        Private Set(Value As String)
            _strSerialNumber = Value.Trim
        End Set
    End Property

    Private _strStartSerialNumber As String = ""
    Public Property StartSerialNumber As String
        Get
            Return _strStartSerialNumber
        End Get
        Private Set(Value As String)
            _strStartSerialNumber = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Missing rather than NotRequired. If the column is absent or null,
    ''' FormatForDisplay still emits an item-data line built from the other ItemData* fields and
    ''' their defaults.
    ''' </summary>
    Private _enmItemDataStatusId As MEvConstants.EMEvDataStatusId = MEvConstants.EMEvDataStatusId.Missing
    Public Property ItemDataStatusId As MEvConstants.EMEvDataStatusId
        Get
            Return _enmItemDataStatusId
        End Get
        Private Set(Value As MEvConstants.EMEvDataStatusId)
            _enmItemDataStatusId = Value
        End Set
    End Property

    Private _strItemDataStatusDescription As String = ""
    Public Property ItemDataStatusDescription As String
        Get
            Return _strItemDataStatusDescription
        End Get
        Private Set(Value As String)
            _strItemDataStatusDescription = Value.Trim
        End Set
    End Property

    Private _strItemDataDescription As String = ""
    Public Property ItemDataDescription As String
        Get
            Return _strItemDataDescription
        End Get
        Private Set(Value As String)
            _strItemDataDescription = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Selects which of ItemDataAsText, ItemDataAsInteger or ItemDataAsFloat FormatForDisplay
    ''' prints; the default Text prints ItemDataAsText.
    ''' </summary>
    Private _enmItemDataTypeId As MEvConstants.EMEvItemDataTypeId = MEvConstants.EMEvItemDataTypeId.Text
    Public Property ItemDataTypeId As MEvConstants.EMEvItemDataTypeId
        Get
            Return _enmItemDataTypeId
        End Get
        Private Set(Value As MEvConstants.EMEvItemDataTypeId)
            _enmItemDataTypeId = Value
        End Set
    End Property

    Private _strItemDataTypeName As String = ""
    Public Property ItemDataTypeName As String
        Get
            Return _strItemDataTypeName
        End Get
        Private Set(Value As String)
            _strItemDataTypeName = Value.Trim
        End Set
    End Property

    Private _strItemDataAsText As String = ""
    Public Property ItemDataAsText As String
        Get
            Return _strItemDataAsText
        End Get
        Private Set(Value As String)
            _strItemDataAsText = Value.Trim
        End Set
    End Property

    Private _intItemDataAsInteger As Integer = 0
    Public Property ItemDataAsInteger As Integer
        Get
            Return _intItemDataAsInteger
        End Get
        Private Set(Value As Integer)
            _intItemDataAsInteger = Value
        End Set
    End Property

    Private _dblItemDataAsFloat As Double = 0
    Public Property ItemDataAsFloat As Double
        Get
            Return _dblItemDataAsFloat
        End Get
        Private Set(Value As Double)
            _dblItemDataAsFloat = Value
        End Set
    End Property

    Private _strEndSerialNumber As String = ""
    Public Property EndSerialNumber As String
        Get
            Return _strEndSerialNumber
        End Get
        Private Set(Value As String)
            _strEndSerialNumber = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the IdleTimeStartTime and IdleTimeTotalSeconds columns in the same way as
    ''' ElapsedTime; the stored idle days and fraction columns are not used.
    ''' </summary>
    Private _IdleTime As New MEvTimeSpan
    Public ReadOnly Property IdleTime As MEvTimeSpan
        Get
            Return _IdleTime
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 1 when the IdObjectPartsPerCycle column is absent or null.
    ''' </summary>
    Private _idObjectPartsPerCycle As Integer = 1
    Public Property IdObjectPartsPerCycle As Integer
        Get
            Return _idObjectPartsPerCycle
        End Get
        Private Set(Value As Integer)
            _idObjectPartsPerCycle = Value
        End Set
    End Property

    ' Bad parts determined at the start of the cycle. This value is calculated from other items in the EndCycleEvent record
    Private _badPartsThisCycle As Integer = 0
    Public Property BadPartsThisCycle As Integer
        Get
            Return _badPartsThisCycle
        End Get
        Private Set(Value As Integer)
            _badPartsThisCycle = Value
        End Set
    End Property

    ' Bad parts nominal cycle time. This value is calculated from other items in the EndCycleEvent record
    Private _badPartsNominalSeconds As Integer = 0
    ''' <summary>
    ''' The setter is public, unlike the other cycle counters, so this value can be replaced after
    ''' loading.
    ''' </summary>
    Public Property BadPartsNominalSeconds As Integer
        Get
            Return _badPartsNominalSeconds
        End Get
        Set(Value As Integer)
            _badPartsNominalSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 3600 when the IdObjectNominalCycleTimeInSeconds column is absent or null.
    ''' </summary>
    Private _idObjectNominalCycleTimeInSeconds As Integer = 3600
    Public Property IdObjectNominalCycleTimeInSeconds As Integer
        Get
            Return _idObjectNominalCycleTimeInSeconds
        End Get
        Private Set(Value As Integer)
            _idObjectNominalCycleTimeInSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from its own column and kept separate from DateTimeStamp. No flag records whether it
    ''' was present, so an absent column leaves the Date default.
    ''' </summary>
    Private _dtmRecordDateTimeStamp As Date
    Public Property RecordDateTimeStamp() As Date
        Get
            Return Me._dtmRecordDateTimeStamp
        End Get
        Private Set(ByVal value As Date)
            Me._dtmRecordDateTimeStamp = value
        End Set
    End Property

    Private _enmDateTimeStampSourceId As MEvConstants.EMEvDateTimeStampSourceId = MEvConstants.EMEvDateTimeStampSourceId.Undefined
    Public Property DateTimeStampSourceId As MEvConstants.EMEvDateTimeStampSourceId
        Get
            Return _enmDateTimeStampSourceId
        End Get
        Private Set(Value As MEvConstants.EMEvDateTimeStampSourceId)
            _enmDateTimeStampSourceId = Value
        End Set
    End Property

    Private _strDateTimeStampSourceDescription As String = ""
    Public Property DateTimeStampSourceDescription As String
        Get
            Return _strDateTimeStampSourceDescription
        End Get
        Private Set(Value As String)
            _strDateTimeStampSourceDescription = Value.Trim
        End Set
    End Property

    ' Records with the same date/time stamp are sorted by increasing SortPosition. This is a secondary sort field
    '    so it is not displayed to the user and hence is not included in edit masks.
    Private _intSortPosition As Integer = 0
    Public Property SortPosition As Integer
        Get
            Return _intSortPosition
        End Get
        Private Set(Value As Integer)
            _intSortPosition = Value
        End Set
    End Property

    ' Utilization role used when this data item was interpreted. 
    ' Data items tagged as Production will be tagged as ActivityStart/Start when the activity is unknown or Interrupt/Production when a real shop floor activity
    Private _enmUtilizationRoleId As MEvConstants.EMEvUtilizationRoleId = MEvConstants.EMEvUtilizationRoleId.Information
    Public Property UtilizationRoleId As MEvConstants.EMEvUtilizationRoleId
        Private Set(value As MEvConstants.EMEvUtilizationRoleId)
            Me._enmUtilizationRoleId = value
        End Set
        Get
            Return Me._enmUtilizationRoleId
        End Get
    End Property

    ''' <summary>
    ''' Stored as read, without trimming, unlike UtilizationRoleId's neighbouring text fields.
    ''' </summary>
    Private _strUtilizationRoleName As String = ""
    Public Property UtilizationRoleName As String
        Private Set(value As String)
            Me._strUtilizationRoleName = value
        End Set
        Get
            Return Me._strUtilizationRoleName
        End Get
    End Property

    ''' <summary>
    ''' The edit fields stay at 0, empty text or Date.MinValue unless the EditSourceRecordId,
    ''' EditedByUserId, EditedByUserName and EditedDate columns hold values.
    ''' </summary>
    Private _editSourceRecordId As Integer = 0
    Public Property EditSourceRecordId As Integer
        Get
            Return _editSourceRecordId
        End Get
        Private Set(Value As Integer)
            _editSourceRecordId = Value
        End Set
    End Property

    Private _editedByUserId As Integer = 0
    Public Property EditedByUserId As Integer
        Get
            Return _editedByUserId
        End Get
        Private Set(Value As Integer)
            _editedByUserId = Value
        End Set
    End Property

    Private _editedByUserName As String = ""
    Public Property EditedByUserName As String
        Get
            Return _editedByUserName
        End Get
        Private Set(Value As String)
            _editedByUserName = Value
        End Set
    End Property

    Private _editedDate As Date = Date.MinValue
    Public Property EditedDate As Date
        Get
            Return _editedDate
        End Get
        Private Set(Value As Date)
            _editedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The suppression fields follow the same rule as the edit fields: 0, empty text or
    ''' Date.MinValue until their columns supply a value.
    ''' </summary>
    Private _suppressedByUserId As Integer = 0
    Public Property SuppressedByUserId As Integer
        Get
            Return _suppressedByUserId
        End Get
        Private Set(Value As Integer)
            _suppressedByUserId = Value
        End Set
    End Property

    Private _suppressedByUserName As String = ""
    Public Property SuppressedByUserName As String
        Get
            Return _suppressedByUserName
        End Get
        Private Set(Value As String)
            _suppressedByUserName = Value
        End Set
    End Property

    Private _suppressedDate As Date = Date.MinValue
    Public Property SuppressedDate As Date
        Get
            Return _suppressedDate
        End Get
        Private Set(Value As Date)
            _suppressedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves DataItemObject as Nothing and every field at its declared default.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' ReadFromDataRecord uses this constructor so the data item is attached before any column is
    ''' copied.
    ''' </summary>
    Private Sub New(di As MEvDataItem)
        DataItemObject = di

    End Sub

    ''' <summary>
    ''' Delegates all column copying to the three-argument overload and then only decides whether to
    ''' link the previous record. Example: if previousMark has TypeId Session but RoleId Start, the
    ''' condition fails and PreviousMark stays Nothing.
    ''' </summary>
    Public Shared Overloads Function ReadFromDataRecord(d As System.Data.OleDb.OleDbDataReader, di As MEvDataItem, previousMark As MEvDataRecord, recordNumber As Integer) As MEvDataRecord
        Dim mevr As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(d, di, recordNumber)
        ' AndAlso short-circuits, so a Nothing previousMark is rejected before its Value is read.
        If previousMark IsNot Nothing AndAlso _
            previousMark.Value.TypeId = MEvConstants.EMEvValueTypeId.Session AndAlso _
            previousMark.Value.RoleId = MEvConstants.EMEvValueRoleId.SessionMark Then
            mevr.PreviousMark = previousMark
        End If
        Return mevr
    End Function

    ''' <summary>
    ''' Create a new data record from a database record. The table has a field for each data record property. Field membership
    ''' is checked to handle version changes that might eliminate fields.
    ''' </summary>
    ''' <param name="d">A prior data reader call into the MachineEv table</param>
    ''' <param name="di">The base data item for this row of data</param>
    ''' <returns>The newly created record with all fields set with the data from the table</returns>
    ''' <remarks>Assumes the required table has already been selected with a prior SQL query</remarks>
    Public Shared Overloads Function ReadFromDataRecord(ByVal d As System.Data.OleDb.OleDbDataReader, _
                                                        ByVal di As MEvDataItem, _
                                                        ByVal recordNumber As Integer) As MEvDataRecord
        ' A missing reader gives Nothing rather than an exception, so callers must handle a
        ' Nothing result.
        If d Is Nothing Then
            Return Nothing
        End If
        Dim mevr As MEvDataRecord
        Dim strColumnName As String
        Dim intColumnIndex As Integer

        Try
            ' The record is created before the loop so every column, in whatever order the query
            ' returns it, writes into the same instance.
            mevr = New MEvDataRecord(di)
            ' Only the reader's current row is read; the caller positions the reader. The loop
            ' visits each column once, from index 0 up to FieldCount - 1.
            For intColumnIndex = 0 To d.FieldCount - 1
                strColumnName = d.GetName(intColumnIndex)
                ' DBNull columns are skipped entirely. Their properties keep the defaults from the
                ' field declarations, and flags such as HasStartTime and DateTimeStampExists stay
                ' False.
                If Not d.IsDBNull(intColumnIndex) Then
                    ' Import column value into new data record
                    Try
                        ' Enum.IsDefined with a string compares names case-sensitively, so a
                        ' column must be spelled exactly like an EFieldId member. Columns with
                        ' other names are ignored without any message. The Parse call below
                        ' ignores case, but by then the name has already matched exactly.
                        If EFieldId.IsDefined(GetType(EFieldId), strColumnName) Then

                            Dim fid As EFieldId = DirectCast(EFieldId.Parse(GetType(EFieldId), strColumnName, True), EFieldId)
                            ' Each Case reads with the typed getter for the expected column type.
                            ' If the column holds another type, the getter throws, the inner Catch
                            ' reports it, and the loop moves on, leaving this property at its
                            ' default.
                            Select Case fid
                                Case EFieldId.Id : mevr.Id = d.GetInt32(intColumnIndex)
                                Case EFieldId.DataItemNumber : mevr.DataItemNumber = d.GetInt32(intColumnIndex)
                                Case EFieldId.DataItemName : mevr.DataItemName = d.GetString(intColumnIndex)
                                Case EFieldId.GroupNumber : mevr.GroupNumber = d.GetInt32(intColumnIndex)
                                Case EFieldId.GroupName : mevr.GroupName = d.GetString(intColumnIndex)
                                Case EFieldId.WorkstationId : mevr.WorkstationId = d.GetInt32(intColumnIndex)
                                Case EFieldId.WorkstationName : mevr.WorkstationName = d.GetString(intColumnIndex)
                                Case EFieldId.ProgramId : mevr.ProgramId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ProgramName : mevr.ProgramName = d.GetString(intColumnIndex)
                                ' Reading the start time also raises HasStartTime, so callers can
                                ' tell a loaded time from the Date default.
                                Case EFieldId.ProgramStartTime : mevr.ProgramStartTime = d.GetDateTime(intColumnIndex) : mevr.HasStartTime = True
                                Case EFieldId.SequenceNumber : mevr.SequenceNumber = d.GetInt32(intColumnIndex)
                                Case EFieldId.ConnectionId : mevr.ConnectionId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ConnectionName : mevr.ConnectionName = d.GetString(intColumnIndex)
                                Case EFieldId.RawData : mevr.RawData = d.GetString(intColumnIndex)
                                Case EFieldId.DateTimeStamp : mevr.DateTimeStamp = d.GetDateTime(intColumnIndex) : mevr.DateTimeStampExists = True
                                Case EFieldId.DateOnly : mevr.DateOnly = d.GetDateTime(intColumnIndex)
                                Case EFieldId.TimeOnly : mevr.TimeOnly = d.GetDateTime(intColumnIndex)
                                Case EFieldId.OperatorId : mevr.OperatorId = d.GetInt32(intColumnIndex)
                                Case EFieldId.OperatorName : mevr.OperatorName = d.GetString(intColumnIndex)
                                Case EFieldId.IdentifierName : mevr.IdentifierName = d.GetString(intColumnIndex)
                                Case EFieldId.IdentifierValue : mevr.IdentifierValue = d.GetString(intColumnIndex)
                                ' Integer ids are assigned directly to enum-typed properties
                                ' through Visual Basic's implicit conversion, so a number with no
                                ' matching enum member is still stored as that number.
                                Case EFieldId.IdentifierObjectTypeId : mevr.IdentifierObjectTypeId = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdentifierObjectType : mevr.IdentifierObjectType = d.GetString(intColumnIndex)
                                Case EFieldId.IdentifierObjectId : mevr.IdentifierObjectId = d.GetString(intColumnIndex)
                                Case EFieldId.IdentifierObjectName : mevr.IdentifierObjectName = d.GetString(intColumnIndex) : mevr.HasIdentifierObjectName = mevr.IdentifierObjectName.Length > 0
                                Case EFieldId.IdentifierObjectVersion : mevr.IdentifierObjectVersion = d.GetString(intColumnIndex) : mevr.HasIdentifierObjectVersion = mevr.IdentifierObjectVersion.Length > 0
                                Case EFieldId.IdentifierStatusId : mevr.IdentifierStatusId = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdentifierStatusDescription : mevr.IdentifierStatusDescription = d.GetString(intColumnIndex)

                                ' Reading the value type id is what marks Value as defined. The
                                ' other Value* columns do not touch IsDefined, so a row with a
                                ' null ValueTypeId leaves IsDefined False even if other value
                                ' fields were loaded.
                                Case EFieldId.ValueTypeId : mevr.Value.TypeId = d.GetInt32(intColumnIndex) : mevr.Value.IsDefined = True
                                Case EFieldId.ValueTypeName : mevr.Value.TypeName = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueListNumber : mevr.Value.ListNumber = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueListName : mevr.Value.ListName = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueValueId : mevr.Value.ValueId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueValueLabel : mevr.Value.ValueLabel = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDescription : mevr.Value.Description = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueValueUniqueId : mevr.Value.UniqueId = d.GetString(intColumnIndex)
                                Case EFieldId.ValueRoleId : mevr.Value.RoleId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueRoleName : mevr.Value.RoleName = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueStatusId : mevr.Value.StatusId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueStatusDescription : mevr.Value.StatusDescription = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDataStatusId : mevr.Value.DataStatusId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueDataStatusDescription : mevr.Value.DataStatusDescription = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDataDescription : mevr.Value.DataDescription = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDataTypeId : mevr.Value.DataTypeId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueDataTypeName : mevr.Value.DataTypeName = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDataAsText : mevr.Value.DataAsText = d.GetString(intColumnIndex).Trim
                                Case EFieldId.ValueDataAsInteger : mevr.Value.DataAsInteger = d.GetInt32(intColumnIndex)
                                Case EFieldId.ValueDataAsFloat : mevr.Value.DataAsFloat = d.GetDouble(intColumnIndex)
                                ' HasExtraData follows the trimmed text, so extra data made only
                                ' of spaces counts as absent.
                                Case EFieldId.ValueExtraData : mevr.Value.ExtraData = d.GetString(intColumnIndex).Trim : mevr.Value.HasExtraData = mevr.Value.ExtraData.Length > 0

                                ' Start time and total seconds go through the MEvTimeSpan update
                                ' methods because its setters are private. Only the start time
                                ' raises its Exists flag.
                                Case EFieldId.ElapsedTimeStartTime : mevr.ElapsedTime.UpdateStartTime(d.GetDateTime(intColumnIndex))
                                Case EFieldId.ElapsedTimeTotalSeconds : mevr.ElapsedTime.UpdateTotalSeconds(d.GetInt32(intColumnIndex))
                                ' These cases are matched with an empty body, so the stored days
                                ' and fraction-of-day columns have no effect. MEvTimeSpan derives
                                ' both from the loaded seconds instead.
                                Case EFieldId.ElapsedTimeTotalDays, EFieldId.ElapsedTimeFractionOfDay

                                Case EFieldId.SerialNumber : mevr.SerialNumber = d.GetString(intColumnIndex).Trim
                                Case EFieldId.StartSerialNumber : mevr.StartSerialNumber = d.GetString(intColumnIndex).Trim

                                Case EFieldId.ItemDataStatusId : mevr.ItemDataStatusId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ItemDataStatusDescription : mevr.ItemDataStatusDescription = d.GetString(intColumnIndex)
                                Case EFieldId.ItemDataDescription : mevr.ItemDataDescription = d.GetString(intColumnIndex)
                                Case EFieldId.ItemDataTypeId : mevr.ItemDataTypeId = d.GetInt32(intColumnIndex)
                                Case EFieldId.ItemDataTypeName : mevr.ItemDataTypeName = d.GetString(intColumnIndex)
                                Case EFieldId.ItemDataAsText : mevr.ItemDataAsText = d.GetString(intColumnIndex)
                                Case EFieldId.ItemDataAsInteger : mevr.ItemDataAsInteger = d.GetInt32(intColumnIndex)
                                Case EFieldId.ItemDataAsFloat : mevr.ItemDataAsFloat = d.GetDouble(intColumnIndex)

                                Case EFieldId.EndSerialNumber : mevr.EndSerialNumber = d.GetString(intColumnIndex)

                                Case EFieldId.IdleTimeStartTime : mevr.IdleTime.UpdateStartTime(d.GetDateTime(intColumnIndex))
                                Case EFieldId.IdleTimeTotalSeconds : mevr.IdleTime.UpdateTotalSeconds(d.GetInt32(intColumnIndex))
                                ' As with elapsed time, the stored idle days and fraction are not
                                ' read; TotalDays and FractionOfDay come from the idle seconds.
                                Case EFieldId.IdleTimeTotalDays, EFieldId.IdleTimeFractionOfDay

                                Case EFieldId.RecordDateTimeStamp : mevr.RecordDateTimeStamp = d.GetDateTime(intColumnIndex)
                                Case EFieldId.DateTimeStampSourceId : mevr.DateTimeStampSourceId = d.GetInt32(intColumnIndex)
                                Case EFieldId.DateTimeStampSourceDescription : mevr.DateTimeStampSourceDescription = d.GetString(intColumnIndex)

                                Case EFieldId.SortPosition : mevr.SortPosition = d.GetInt32(intColumnIndex)

                                ' AdjustedIdle and AdjustedRun expose public fields, so these
                                ' assignments write them directly without any setter logic.
                                Case EFieldId.IdleIsAdjusted : mevr.AdjustedIdle.IsAdjusted = d.GetBoolean(intColumnIndex)
                                Case EFieldId.IdleAdjustValue : mevr.AdjustedIdle.Value = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdleAdjustSeconds : mevr.AdjustedIdle.Seconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdleAdjustDays : mevr.AdjustedIdle.Days = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdleAdjustDayFraction : mevr.AdjustedIdle.DayFraction = d.GetDateTime(intColumnIndex)

                                Case EFieldId.RunIsAdjusted : mevr.AdjustedRun.IsAdjusted = d.GetBoolean(intColumnIndex)
                                Case EFieldId.RunAdjustValue : mevr.AdjustedRun.Value = d.GetInt32(intColumnIndex)
                                Case EFieldId.RunAdjustSeconds : mevr.AdjustedRun.Seconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.RunAdjustDays : mevr.AdjustedRun.Days = d.GetInt32(intColumnIndex)
                                Case EFieldId.RunAdjustDayFraction : mevr.AdjustedRun.DayFraction = d.GetDateTime(intColumnIndex)

                                Case EFieldId.IdObjectPartsPerCycle : mevr.IdObjectPartsPerCycle = d.GetInt32(intColumnIndex)
                                Case EFieldId.IdObjectNominalCycleTimeInSeconds : mevr.IdObjectNominalCycleTimeInSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.DataItemTypeId : mevr.DataItemTypeId = d.GetInt32(intColumnIndex)
                                Case EFieldId.UtilizationRoleId : mevr.UtilizationRoleId = d.GetInt32(intColumnIndex)
                                Case EFieldId.UtilizationRoleName : mevr.UtilizationRoleName = d.GetString(intColumnIndex)
                                Case EFieldId.ConnectionDataItemCode : mevr.ConnectionDataItemCode = d.GetInt32(intColumnIndex)

                                ' RecordVersion keeps its default of 1 when this column is absent
                                ' or null.
                                Case EFieldId.RecordVersion : mevr.RecordVersion = d.GetInt32(intColumnIndex)

                                Case EFieldId.TotalPartsThisCycle : mevr.TotalPartsThisCycle = d.GetInt32(intColumnIndex)
                                Case EFieldId.BadPartsThisCycle : mevr.BadPartsThisCycle = d.GetInt32(intColumnIndex)
                                Case EFieldId.BadPartsNominalSeconds : mevr.BadPartsNominalSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.ActualEndCycleSeconds : mevr.ActualEndCycleSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.ActualProductionSeconds : mevr.ActualProductionSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.NominalProductionSeconds : mevr.NominalProductionSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.InformationElapsedSeconds : mevr.InformationElapsedSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.ProductionElapsedSeconds : mevr.ProductionElapsedSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.InterruptElapsedSeconds : mevr.InterruptElapsedSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.PlannedBreakElapsedSeconds : mevr.PlannedBreakElapsedSeconds = d.GetInt32(intColumnIndex)
                                Case EFieldId.NotScheduledElapsedSeconds : mevr.NotScheduledElapsedSeconds = d.GetInt32(intColumnIndex)

                                ' EditStatusDescription is read independently of EditStatusId. If
                                ' only the id column is non-null, the description keeps the text
                                ' "Current" from its field default.
                                Case EFieldId.EditStatusId : mevr.EditStatusId = d.GetInt32(intColumnIndex)
                                Case EFieldId.EditStatusDescription : mevr.EditStatusDescription = d.GetString(intColumnIndex)
                                Case EFieldId.EditSourceRecordId : mevr.EditSourceRecordId = d.GetInt32(intColumnIndex)
                                Case EFieldId.EditedByUserId : mevr.EditedByUserId = d.GetInt32(intColumnIndex)
                                Case EFieldId.EditedByUserName : mevr.EditedByUserName = d.GetString(intColumnIndex)
                                Case EFieldId.EditedDate : mevr.EditedDate = d.GetDateTime(intColumnIndex)
                                Case EFieldId.SuppressedByUserId : mevr.SuppressedByUserId = d.GetInt32(intColumnIndex)
                                Case EFieldId.SuppressedByUserName : mevr.SuppressedByUserName = d.GetString(intColumnIndex)
                                ' Enum members declared after SuppressedDate have no Case here, so
                                ' those columns pass the IsDefined test and are then ignored.
                                Case EFieldId.SuppressedDate : mevr.SuppressedDate = d.GetDateTime(intColumnIndex)
                            End Select
                        End If
                    Catch ex As Exception
                        ' A failure in one column is only written to debug output. The record is
                        ' still returned with the remaining columns loaded.
                        Debug.Print("Field: " & strColumnName & ": " & ex.Message)
                    End Try
                End If
            Next
        Catch ex As Exception
            ' A failure outside the per-column handler, such as constructing the record or reading
            ' FieldCount, shows a message box and makes the method return Nothing.
            MsgBox(ex.ToString)
            mevr = Nothing
        End Try

        Return mevr

    End Function

    ''' <summary>
    ''' Builds display text in a fixed order: a session header, the identifier once per context,
    ''' start-record data for Start and StatusTransition roles, item data, editable value data, and,
    ''' for session records, each attached mark. enmFormat matters only for Identifier, which stops
    ''' after the identifier block for roles other than SessionMark. context carries the shared
    ''' HasDisplayedIdentifier flag and the processed list between calls.
    ''' </summary>
    Public Overrides Function FormatForDisplay(enmFormat As ChtDataRecord.EFormat, context As ChtDataRecord.FormatContext) As String
        Dim bld As New Text.StringBuilder
        ' strIndent starts empty and becomes one tab for session marks and consolidated points, so
        ' every later line nests under the header.
        Dim strIndent As String = ""
        Dim strDataStart As String
        Dim strData As String
        Dim start As MEvDataRecord
        ' State records and all other type ids add nothing in this block; only Session records
        ' produce a header or register with the context.
        Select Case Me.Value.TypeId
            Case MEvConstants.EMEvValueTypeId.Session
                ' A session mark starts with its value description on its own line, then an
                ' indented Time line using DateTimeStamp.ToString() in the current culture's
                ' default format.
                If Me.Value.RoleId = MEvConstants.EMEvValueRoleId.SessionMark Then
                    bld.Append(Me.Value.Description & vbCrLf)
                    strIndent = vbTab
                    bld.AppendFormat(strIndent & "Time: {0}" & vbCrLf, Me.DateTimeStamp.ToString())
                Else
                    ' A non-mark session record shown as part of a consolidated point is added to
                    ' the context's processed list and indented. Other context types leave it
                    ' unrecorded and unindented.
                    Select Case context.TypeId
                        Case ChtDataRecord.FormatContext.ContextTypeId.ConsolidatedPoint
                            context.AppendToProcessedList(Me)
                            strIndent = vbTab
                    End Select
                End If
            Case MEvConstants.EMEvValueTypeId.State
        End Select
        ' Second pass on role: a SessionMark record skips the identifier and start lines, while
        ' every other role continues.
        Select Case Me.Value.RoleId
            Case MEvConstants.EMEvValueRoleId.SessionMark
                ' nothing more to display
            Case Else
                ' The flag lives on the shared context, so when several records are formatted with
                ' one context only the first prints its identifier. The flag is set even when the
                ' data item does not require an identifier, which also suppresses identifier lines
                ' for later records.
                If Not context.HasDisplayedIdentifier Then
                    context.HasDisplayedIdentifier = True
                    ' Nothing is printed when the record has no data item or its data item does
                    ' not require an identifier.
                    If Me.DataItemObject IsNot Nothing AndAlso Me.DataItemObject.Properties.RequiresIdentifier Then
                        Select Case Me.IdentifierStatusId
                            Case MEvConstants.EMEvIdentifierStatusId.Valid
                                ' Label order for a valid identifier: object type with object
                                ' name, else the trimmed identifier name with the value, else the
                                ' literal "Identifier". Example: no object name, IdentifierName
                                ' "Job" and value "A12" give "Job: A12".
                                If Me.HasIdentifierObjectName Then
                                    bld.AppendFormat(strIndent & "{0}: {1}" & vbCrLf, Me.IdentifierObjectType, Me.IdentifierObjectName)
                                ElseIf Me.IdentifierName.Trim.Length > 0 Then
                                    bld.AppendFormat(strIndent & "{0}: {1}" & vbCrLf, Me.IdentifierName.Trim, Me.IdentifierValue)
                                Else
                                    bld.AppendFormat(strIndent & "Identifier: {0}" & vbCrLf, Me.IdentifierValue)
                                End If
                                If Me.HasIdentifierObjectVersion Then
                                    bld.AppendFormat(strIndent & "Version: {0}" & vbCrLf, Me.IdentifierObjectVersion)
                                End If
                            ' Every status other than Valid, including the NotValidatable default,
                            ' prints the label with "[none]" instead of a value.
                            Case Else ' Missing, unknown
                                If Me.IdentifierName.Trim.Length > 0 Then
                                    bld.AppendFormat(strIndent & "{0}: [none]" & vbCrLf, Me.IdentifierName.Trim)
                                Else
                                    bld.AppendFormat(strIndent & "Identifier: [none]" & vbCrLf)
                                End If
                        End Select
                    End If
                End If

                ' Early exit for identifier-only display: the caller gets the session header and
                ' identifier lines and nothing else. Session marks never reach this, since their
                ' role takes the empty branch above.
                If enmFormat = ChtDataRecord.EFormat.Identifier Then
                    Return bld.ToString
                End If

                Select Case Me.Value.RoleId
                    ' Only Start and StatusTransition roles look up a start record; other roles go
                    ' straight to the item data.
                    Case MEvConstants.EMEvValueRoleId.Start, MEvConstants.EMEvValueRoleId.StatusTransition
                        ' More standard based on static item value
                        start = Utility.MyData.MachineEventHandler.DataRecords.GetStart(Me)
                        If start IsNot Nothing Then
                            ' A start whose data status is NotRequired contributes nothing.
                            ' Otherwise its data description and value are printed, the value
                            ' chosen by data type, for example DataAsInteger as text for the
                            ' Integer type.
                            Select Case start.Value.DataStatusId
                                Case MEvConstants.EMEvDataStatusId.NotRequired
                                Case Else
                                    Select Case start.Value.DataTypeId
                                        Case MEvConstants.EMEvValueDataTypeId.Integer : strDataStart = Convert.ToString(start.Value.DataAsInteger)
                                        Case MEvConstants.EMEvValueDataTypeId.Float : strDataStart = Convert.ToString(start.Value.DataAsFloat)
                                        Case Else : strDataStart = start.Value.DataAsText
                                    End Select
                                    bld.AppendFormat(strIndent & "{0}: {1}" & vbCrLf, start.Value.DataDescription, strDataStart)
                            End Select
                        End If
                End Select
        End Select

        ' Non-editable data item value, generated from edit data
        Select Case Me.ItemDataStatusId
            ' Item data is printed unless its status is NotRequired. Because the default status is
            ' Missing, a record without this column still prints a line built from an empty
            ' description and empty text.
            Case MEvConstants.EMEvDataStatusId.NotRequired
            Case Else
                ' Float and Integer go through Convert.ToString, which formats with the current
                ' culture, so 2.5 may appear as "2,5" on some systems.
                Select Case Me.ItemDataTypeId
                    Case MEvConstants.EMEvItemDataTypeId.Float : strData = Convert.ToString(Me.ItemDataAsFloat)
                    Case MEvConstants.EMEvItemDataTypeId.Integer : strData = Convert.ToString(Me.ItemDataAsInteger)
                    Case Else : strData = Me.ItemDataAsText
                End Select
                bld.AppendFormat(strIndent & "{0}: {1}" & vbCrLf, Me.ItemDataDescription, strData)
        End Select

        ' Editable data item value
        Select Case Me.Value.DataStatusId
            ' The editable value uses the opposite default: Value.DataStatusId starts as
            ' NotRequired, so nothing is printed unless the ValueDataStatusId column supplied
            ' another status.
            Case MEvConstants.EMEvDataStatusId.NotRequired
            Case Else
                Select Case Me.Value.DataTypeId
                    Case MEvConstants.EMEvValueDataTypeId.Integer : strData = Convert.ToString(Me.Value.DataAsInteger)
                    Case MEvConstants.EMEvValueDataTypeId.Float : strData = Convert.ToString(Me.Value.DataAsFloat)
                    Case Else : strData = Me.Value.DataAsText
                End Select
                bld.AppendFormat(strIndent & "{0}: {1}" & vbCrLf, Me.Value.DataDescription, strData)
        End Select

        Select Case Me.Value.TypeId
            ' Marks are numbered from 1 in list order, counting only entries whose role is
            ' SessionMark. Other entries returned by GetMarks are skipped without using a number.
            Case MEvConstants.EMEvValueTypeId.Session
                ' check for erroneous marks added as interrupts, each attaches to the activity
                Dim lstMark As List(Of MEvDataRecord) = Utility.MyData.MachineEventHandler.DataRecords.GetMarks(Me)
                If lstMark IsNot Nothing Then
                    Dim i As Long = 0
                    ' One Mark context is created per call and shared by every mark in the loop.
                    ' Each mark is formatted recursively with the CurrentData format and separated
                    ' from the previous text by a blank line.
                    Dim contextMark As ChtDataRecord.FormatContext = ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.Mark)
                    For Each mk As MEvDataRecord In lstMark
                        Select Case mk.Value.RoleId
                            Case MEvConstants.EMEvValueRoleId.SessionMark
                                i += 1
                                bld.AppendFormat(vbCrLf & vbCrLf & strIndent & "Mark {0}: {1}", i, mk.FormatForDisplay(ChtDataRecord.EFormat.CurrentData, contextMark))
                        End Select
                    Next
                End If
        End Select

        ' The finished text is also written to debug output before being returned.
        Debug.Print(bld.ToString)

        Return bld.ToString
    End Function

    ''' <summary>
    ''' Records are keyed by their trimmed serial number, so two records with the same SerialNumber
    ''' report the same key.
    ''' </summary>
    Public Overrides ReadOnly Property Key As String
        Get
            Return Me.SerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Common field id names used to reference fields from the database
    ''' </summary>
    ''' <remarks>Only a few of these ID's show up in edit interfaces, especially when data should not be edited by the engineer.
    ''' Elapsed time data is segmented here because it is a TimeSpan value with two different display modes and is the only structure,
    ''' but it is only displayed/edited as a combined unit - not user accessible segments.</remarks>
    Public Enum EFieldId
        ''' <summary>
        ''' Member names double as column names. ReadFromDataRecord matches each reader column to a
        ''' member by exact name, so renaming a member stops that column from loading. Values are
        ''' implicit, counting from 0 in declaration order.
        ''' </summary>
        Id
        DataItemNumber
        DataItemName
        GroupNumber
        GroupName
        WorkstationId
        WorkstationName
        ProgramId
        ProgramName
        ProgramStartTime
        SequenceNumber
        ConnectionId
        ConnectionName
        RawData
        DateTimeStamp
        DateOnly
        TimeOnly
        OperatorId
        OperatorName
        IdentifierName
        IdentifierValue
        IdentifierObjectType
        IdentifierStatusId
        IdentifierStatusDescription
        IdentifierObjectId
        IdentifierObjectName
        IdentifierObjectVersion
        ValueTypeId
        ValueTypeName
        ValueListNumber
        ValueListName
        ValueValueId
        ValueValueLabel
        ValueDescription
        ValueRoleId
        ValueRoleName
        ValueStatusId
        ValueStatusDescription
        ValueDataStatusId
        ValueDataStatusDescription
        ValueDataDescription
        ValueDataTypeId
        ValueDataTypeName
        ValueDataAsText
        ValueDataAsInteger
        ValueDataAsFloat
        ValueExtraData
        ElapsedTimeStartTime
        ElapsedTimeTotalSeconds
        ''' <summary>
        ''' Listed so the reader recognises the column, though it has no effect on the loaded
        ''' record; the same holds for the idle-time days and fraction below.
        ''' </summary>
        ElapsedTimeTotalDays
        ElapsedTimeFractionOfDay
        SerialNumber
        StartSerialNumber
        ItemDataStatusId
        ItemDataStatusDescription
        ItemDataDescription
        ItemDataTypeId
        ItemDataTypeName
        ItemDataAsText
        ItemDataAsInteger
        ItemDataAsFloat
        EndSerialNumber
        IdleTimeStartTime
        IdleTimeTotalSeconds
        IdleTimeTotalDays
        IdleTimeFractionOfDay
        RecordDateTimeStamp
        DateTimeStampSourceId
        DateTimeStampSourceDescription
        SortPosition
        IdleIsAdjusted
        IdleAdjustValue
        IdleAdjustSeconds
        IdleAdjustDays
        IdleAdjustDayFraction
        RunIsAdjusted
        RunAdjustValue
        RunAdjustSeconds
        RunAdjustDays
        RunAdjustDayFraction
        ''' <summary>
        ''' Declared after the adjustment fields rather than with the other identifier fields;
        ''' position changes only the numeric value, not column matching.
        ''' </summary>
        IdentifierObjectTypeId
        ValueValueUniqueId
        IdObjectPartsPerCycle
        IdObjectNominalCycleTimeInSeconds
        DataItemTypeId
        UtilizationRoleId
        UtilizationRoleName
        ConnectionDataItemCode
        RecordVersion
        TotalPartsThisCycle
        BadPartsThisCycle
        BadPartsNominalSeconds
        ActualEndCycleSeconds
        ActualProductionSeconds
        NominalProductionSeconds
        InformationElapsedSeconds
        ProductionElapsedSeconds
        InterruptElapsedSeconds
        PlannedBreakElapsedSeconds
        NotScheduledElapsedSeconds
        EditStatusId
        EditStatusDescription
        EditSourceRecordId
        EditedByUserId
        EditedByUserName
        EditedDate
        SuppressedByUserId
        SuppressedByUserName
        SuppressedDate
        ' Columns known only to the edit copy (MEvDataRecords.SaveChanges) and to the replace
        ' update (EditStatus, EditTimeStamp, UserName, UserId).
        ActionStatusConditionText
        ''' <summary>
        ''' Names from here to VarStringValue match in the reader but have no Case branch, so their
        ''' data is not loaded into the record.
        ''' </summary>
        ActualSeconds
        AlarmMessageId
        AlarmNumber
        AlarmText
        CncName
        CncSerialNumber
        CurrentIdentifierCycleNumber
        CurrentIdentifierCycleStartSerialNumber
        CurrentIdentifierObjectId
        CurrentIdentifierObjectName
        DataItemLabel
        EditEndId
        EditId
        EditStatus
        EditTimeStamp
        EditedIdObjectNominalCycleTime
        EditedIdentifierObjectCycleNumber
        EditedIdentifierObjectCycleStartSerialNumber
        EditedIdentifierObjectName
        EditedIdentifierObjectNumber
        EditedInformationProductionCycleTime
        EditedInterruptedProductionCycleTime
        EditedNotScheduledForWorkCycleTime
        EditedPlannedDowntimeCycleTime
        EditedProductionCycleTime
        EditedProductionRunTime
        EditedTimeStamp
        EditedValueRoleId
        ElapsedTimeLabel
        ElapsedTimeName
        ElapsedTimeValue
        EventValueChoice
        GoodPartsThisCycle
        IdObjectCycleNumber
        IdentifierObjectCycleStartSerialNumber
        IdentifierObjectTypeName
        IdleTimeLabel
        IdleTimeName
        IdleTimeValue
        IsCurrent
        MachineId
        NextIdleElapsedTimeFractionOfDay
        NextIdleElapsedTimeTotalDays
        NextIdleElapsedTimeTotalSeconds
        NominalSeconds
        OperatorLabel
        OriginalId
        PreviousCurrentIdentifierCycleNumber
        PreviousCurrentIdentifierCycleStartSerialNumber
        PreviousCurrentIdentifierObjectId
        PreviousCurrentIdentifierObjectName
        PreviousDateTimeStamp
        SessionExplanation
        Shadowed
        TotalSecondsSinceLastUpdate
        TotalSecondsUntilNextUpdate
        UserId
        UserName
        ValueReason
        VarEventLabel
        VarEventName
        VarEventTimeStamp
        VarEventValueCsv
        VarFloatLabel
        VarFloatName
        VarFloatUnits
        VarFloatValue
        VarIntegerLabel
        VarIntegerName
        VarIntegerUiType
        VarIntegerUnits
        VarStringLabel
        VarStringName
        VarStringValue
        ' Not a column.
        Undefined
    End Enum

#Region "DataValue subclass for type, role, data and status as well as analysis properties"
    ''' <summary>
    ''' Plain holder with public fields for the Value* columns. An unloaded value is Generic, with
    ''' Unknown role, Normal status and NotRequired data status, and FormatForDisplay prints no
    ''' value line for it.
    ''' </summary>
    Public Class MEvDataRecordValue
        ''' <summary>
        ''' Becomes True only when the ValueTypeId column is loaded.
        ''' </summary>
        Public IsDefined As Boolean = False
        Public TypeId As MEvConstants.EMEvValueTypeId = MEvConstants.EMEvValueTypeId.Generic
        Public TypeName As String = ""
        Public ListNumber As Integer = 0
        Public ListName As String = ""
        Public ValueId As Integer = 0
        Public ValueLabel As String = ""
        Public Description As String = ""
        Public RoleId As MEvConstants.EMEvValueRoleId = MEvConstants.EMEvValueRoleId.Unknown
        Public RoleName As String = ""
        Public StatusId As MEvConstants.EMEvValueStatusId = MEvConstants.EMEvValueStatusId.Normal
        Public StatusDescription As String = ""
        Public DataStatusId As MEvConstants.EMEvDataStatusId = MEvConstants.EMEvDataStatusId.NotRequired
        Public DataStatusDescription As String = ""
        Public DataDescription As String = ""
        Public DataTypeId As MEvConstants.EMEvValueDataTypeId = MEvConstants.EMEvValueDataTypeId.Text
        Public DataTypeName As String = ""
        Public DataAsText As String = ""
        Public DataAsInteger As Integer = 0
        Public DataAsFloat As Double = 0
        Public ExtraData As String = ""
        Public HasExtraData As Boolean = False
        Public UniqueId As String = ""

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Picks the field that matches DataTypeId: Integer with 42 returns "42", Float returns
        ''' DataAsFloat.ToString in the current culture, and any other type, including the Text
        ''' default, returns DataAsText unchanged.
        ''' </summary>
        Public Function DataValueToString() As String
            Select Case Me.DataTypeId
                Case MEvConstants.EMEvValueDataTypeId.Integer : Return Me.DataAsInteger.ToString
                Case MEvConstants.EMEvValueDataTypeId.Float : Return Me.DataAsFloat.ToString
                Case Else : Return Me.DataAsText
            End Select
        End Function

    End Class
#End Region

#Region "Time span with base start time"
    ''' <summary>
    ''' Common subclass representing an elapsed time with a starting time. The starting time is stored as a fraction of 
    ''' the day (10:45:15.2) and the total elapsed seconds since the starting time.
    ''' </summary>
    Public Class MEvTimeSpan
        ''' <summary>
        ''' Start time and span are stored independently: UpdateStartTime sets one and
        ''' UpdateTotalSeconds the other, in either order.
        ''' </summary>
        Private _startTime As Date              ' begin time relative to the current day
        ''' <summary>
        ''' Raised by UpdateStartTime; loading only the seconds leaves it False.
        ''' </summary>
        Private _exists As Boolean = False      ' have we initialized this time span
        Private _Span As TimeSpan = TimeSpan.Zero          ' time span since the start time

        Public Sub New()

        End Sub

        Public Property StartTime As Date
            Get
                Return Me._startTime
            End Get
            Private Set(ByVal value As Date)
                Me._startTime = value
            End Set
        End Property

        Public Property Exists As Boolean
            Get
                Return Me._exists
            End Get
            Private Set(ByVal value As Boolean)
                Me._exists = True
            End Set
        End Property

        Public Property Span As TimeSpan
            Get
                Return Me._Span
            End Get
            Private Set(ByVal value As TimeSpan)
                Me._Span = value
            End Set
        End Property

        ''' <summary>
        ''' Whole days only: 90000 seconds is about 1.04 days, so this returns 1.
        ''' </summary>
        Public ReadOnly Property TotalDays As Integer
            Get
                Return Math.Floor(Me.Span.TotalDays)
            End Get
        End Property

        ''' <summary>
        ''' Time-of-day part of the span, with whole days and sub-second parts dropped. Adding 90000
        ''' seconds to midnight lands on 01:00:00 of the next day, so 01:00:00 is returned.
        ''' </summary>
        Public ReadOnly Property FractionOfDay As Date
            Get
                Dim span As Date = TimeSerial(0, 0, 0).Add(Me.Span)
                Return TimeSerial(span.Hour, span.Minute, span.Second)
            End Get
        End Property

        Public Sub UpdateStartTime(ByVal startTime As Date)
            Me.StartTime = startTime
            Me.Exists = True
        End Sub

        ''' <summary>
        ''' Replaces the span without changing StartTime or Exists.
        ''' </summary>
        Public Sub UpdateTotalSeconds(ByVal intTotalSeconds As Integer)
            Me.Span = TimeSpan.FromSeconds(intTotalSeconds)
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Set of values for the DataType field.
    ''' </summary>
    Public Enum ETypeId
        ''' <summary>
        ''' Numeric values are explicit, so they stay fixed if members are reordered.
        ''' </summary>
        Undefined = 0
        Session = 1
        State = 2
    End Enum

#Region "Fields required by the database for this class"
    ''' <summary>
    ''' ReadFromDataRecord writes these public fields directly from the Idle* and Run* adjustment
    ''' columns. DayFraction starts at midnight through TimeSerial(0, 0, 0).
    ''' </summary>
    Public Class MEvAdjustedTime
        Public IsAdjusted As Boolean = False
        Public Value As Integer = 0
        Public Seconds As Integer = 0
        Public Days As Integer = 0
        Public DayFraction As Date = TimeSerial(0, 0, 0)
    End Class

    ''' <summary>
    ''' The backing field is declared after the property and defaults to Singleton when the
    ''' DataItemTypeId column is absent or null.
    ''' </summary>
    Public Property DataItemTypeId As MEvConstants.EMEvDataItemTypeId
        Get
            Return Me._dataItemTypeId
        End Get
        Private Set(ByVal value As MEvConstants.EMEvDataItemTypeId)
            Me._dataItemTypeId = value
        End Set
    End Property
    Private _dataItemTypeId As MEvConstants.EMEvDataItemTypeId = MEvConstants.EMEvDataItemTypeId.Singleton

    ''' <summary>
    ''' Manage this table for changes
    ''' </summary>
    Public Property RecordVersion As Integer
        Get
            Return Me._recordVersion
        End Get
        Private Set(ByVal value As Integer)
            Me._recordVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 1, which is what a row without a RecordVersion value reports.
    ''' </summary>
    Private _recordVersion As Integer = 1

    Public Property EditStatusId As MEvConstants.EMEvEditStatusId
        Get
            Return Me._editStatusId
        End Get
        Private Set(ByVal value As MEvConstants.EMEvEditStatusId)
            Me._editStatusId = value
        End Set
    End Property
    Private _editStatusId As MEvConstants.EMEvEditStatusId = MEvConstants.EMEvEditStatusId.Current

    Public Property EditStatusDescription As String
        Get
            Return Me._editStatusDescription
        End Get
        Private Set(ByVal value As String)
            Me._editStatusDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Initialised from the enum member's name, so before loading the description reads "Current",
    ''' matching the default EditStatusId.
    ''' </summary>
    Private _editStatusDescription As String = MEvConstants.EMEvEditStatusId.Current.ToString

    Public Property TotalPartsThisCycle As Integer
        Get
            Return Me._TotalPartsThisCycle
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalPartsThisCycle = value
        End Set
    End Property
    ''' <summary>
    ''' This counter and the elapsed-second counters below all default to 0 and are loaded as whole
    ''' numbers from integer columns. No unit conversion happens in this class.
    ''' </summary>
    Private _TotalPartsThisCycle As Integer = 0

    Public Property ActualEndCycleSeconds As Integer
        Get
            Return Me._ActualEndCycleSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._ActualEndCycleSeconds = value
        End Set
    End Property
    Private _ActualEndCycleSeconds As Integer = 0

    Public Property ActualProductionSeconds As Integer
        Get
            Return Me._ActualProductionSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._ActualProductionSeconds = value
        End Set
    End Property
    Private _ActualProductionSeconds As Integer = 0

    Public Property NominalProductionSeconds As Integer
        Get
            Return Me._NominalProductionSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._NominalProductionSeconds = value
        End Set
    End Property
    Private _NominalProductionSeconds As Integer = 0

    Public Property InformationElapsedSeconds As Integer
        Get
            Return Me._InformationElapsedSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._InformationElapsedSeconds = value
        End Set
    End Property
    Private _InformationElapsedSeconds As Integer = 0

    Public Property ProductionElapsedSeconds As Integer
        Get
            Return Me._ProductionElapsedSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._ProductionElapsedSeconds = value
        End Set
    End Property
    Private _ProductionElapsedSeconds As Integer = 0

    Public Property InterruptElapsedSeconds As Integer
        Get
            Return Me._InterruptElapsedSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._InterruptElapsedSeconds = value
        End Set
    End Property
    Private _InterruptElapsedSeconds As Integer = 0

    Public Property PlannedBreakElapsedSeconds As Integer
        Get
            Return Me._PlannedBreakElapsedSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._PlannedBreakElapsedSeconds = value
        End Set
    End Property
    Private _PlannedBreakElapsedSeconds As Integer = 0

    Public Property NotScheduledElapsedSeconds As Integer
        Get
            Return Me._NotScheduledElapsedSeconds
        End Get
        Private Set(ByVal value As Integer)
            Me._NotScheduledElapsedSeconds = value
        End Set
    End Property
    Private _NotScheduledElapsedSeconds As Integer = 0

#End Region

End Class
