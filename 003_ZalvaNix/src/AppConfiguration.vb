' Reads a ZalvaNix XML configuration file into typed settings and exposes them through the
' DbConfiguration base type. The constructor opens the file and finds the root element. It then
' hands each child element to ExtractValues, which matches element names against PropertyEnum
' without regard to case and assigns the matching property. Setters of the required entries record
' in a flag array whether a usable value arrived, and IsValid reads those flags once and caches
' the result. All parsing happens in the constructor, and most setters are private, so values stay
' fixed afterwards. The exceptions are TestDbConnectionMode, HelperLogEnabled and DragLogEnabled,
' which have public setters.
Imports SfMdi703DbRules.DbRulesWrapper
Imports Sf703ToolsCommon
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' The application configuration is read in a configuration (XML) file.
''' </summary>
Public Class AppConfiguration
    Inherits DbConfiguration

    ''' <summary>
    ''' IsVersionValid compares this with the trimmed Version entry, ignoring letter case: "7.3.266"
    ''' passes and "7.3.265" does not.
    ''' </summary>
    Private Const strcRequiredConfigurationFileVersion As String = "7.3.266"

    ''' <summary>
    ''' _isValid holds the cached IsValid result and _initializedIsValid tells whether it has been
    ''' computed. Neither is ever reset, so the first read of IsValid fixes the value.
    ''' </summary>
    Private _isValid As Boolean
    Private _initializedIsValid As Boolean
    Private _databaseDataPath As String = ""
    Private _userId As Int32 = 0
    Private _workstationId As Int32 = 0
    Private _cciLogEnabled As Boolean = False
    Private _fioLogEnabled As Boolean = False
    ''' <summary>
    ''' Stays 7 when the file has no DaysToKeepLogs entry or its text is not an integer.
    ''' </summary>
    Private _daysToKeepLogs As Int32 = 7
    Private _objectLogEnabled As Boolean = False
    Private _instanceLogEnabled As Boolean = False
    Private _semLogEnabled As Boolean = False
    Private _loginName As String = ""
    Private _version As String = ""
    Private _zenvoRioVersion As String = ""
    Private _helperLogEnabled As Boolean = False
    Private _dragLogEnabled As Boolean = False
    Private _dbLogEnabled As Boolean = False
    ''' <summary>
    ''' Assigning Nothing gives each enum field its enum's zero value until a matching entry is
    ''' parsed.
    ''' </summary>
    Private _dbConnectionMode As ClientDbConnectionModeIdEnum = Nothing
    Private _testDbConnectionMode As ClientTestDbConnectionModeIdEnum = Nothing
    Private _dbLogCallstackMode As ClientDbLogCallstackModeIdEnum = Nothing
    Private _dbProviderId As EDbProviderId = Nothing

    ''' <summary>
    ''' Each member name is both the XML element name it is read from, compared without regard to
    ''' case, and an index into _isPropertyInitialized. Login is read into LoginName. SetupTracing
    ''' has no case in ExtractValues, so such an element is matched and then ignored.
    ''' </summary>
    Private Enum PropertyEnum
        Version
        ZenvoRioVersion
        Login
        PrimaryConnectionString
        HistoryConnectionString
        DatabaseDataPath
        WorkstationId
        UserId
        SetupTracing
        CCILogEnabled
        FioLogEnabled
        ObjectLogEnabled
        InstanceLogEnabled
        SemLogEnabled
        HelperLogEnabled
        DaysToKeepLogs
        DbLogEnabled
        DbConnectionMode
        TestDbConnectionMode
        DbLogCallstackMode
        DbProviderId
    End Enum

    ''' <summary>
    ''' The upper bound equals the count of PropertyEnum values, so every member's numeric value is
    ''' a valid index. Entries start False and change only through the setters of tracked
    ''' properties.
    ''' </summary>
    Private _isPropertyInitialized([Enum].GetValues(GetType(PropertyEnum)).Length) As Boolean

    'root element
    Private Const strcRootName As String = "ZalvaNix"

    Private _primaryConnectionString As String = ""
    Private _historyConnectionString As String = ""

    ''' <summary>
    ''' Being private, this forces every instance to be built from a file path.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(fileName As String)
        MyBase.New()
        ' Parsing runs here, so every property already reflects the file when the constructor
        ' returns. A missing or unreadable file leaves all defaults in place.
        ParseConfiguration(fileName)
    End Sub

    ''' <summary>
    ''' Only a root element named ZalvaNix, in any letter case, is read. Any other root
    ''' leaves every value at its default, so IsValid is False.
    ''' </summary>
    Private Sub ParseConfiguration(fileName As String)
        ' Nothing means the file could not be read, and OpenConfiguration has already shown the
        ' user a message.
        Dim xml As XDocument = OpenConfiguration(fileName)
        If xml Is Nothing Then
            Return
        End If
        ' An XDocument has at most one root element, so this loop runs at most once. A root
        ' written as <zalvanix> still matches.
        For Each elemParent As XElement In xml.Elements()
            Dim strParentName = elemParent.Name.ToString().ToLower
            If strParentName = strcRootName.ToLower Then
                ExtractValues(elemParent)
            End If
        Next
    End Sub

    Private Function OpenConfiguration(fileName As String) As XDocument
        Dim xml As XDocument = Nothing
        Try
            ' DTD content is skipped and, with no resolver, no external resources are fetched
            ' while reading.
            Dim settings As New XmlReaderSettings()
            settings.DtdProcessing = DtdProcessing.Ignore
            settings.XmlResolver = Nothing
            Using reader As XmlReader = XmlReader.Create(fileName, settings)
                xml = XDocument.Load(reader)
            End Using
        Catch oEx As Exception
            MessageBox.Show(String.Format("Cannnot start {0}: missing or invalid configuration file", strcRootName))
        End Try
        Return xml
    End Function

    Private Sub ExtractValues(parent As XElement)
        ' Elements are handled in document order, so when an entry appears twice the later value
        ' wins. Element names that match no PropertyEnum member are skipped.
        For Each elemChild As XElement In parent.Elements()
            Dim strChildName As String = elemChild.Name.ToString.ToLower
            For Each con As PropertyEnum In [Enum].GetValues(GetType(PropertyEnum))
                ' Because of the lowercasing above and the case-insensitive compare, <UserID>,
                ' <userid> and <USERID> all map to PropertyEnum.UserId.
                If (con.ToString.Equals(strChildName, StringComparison.InvariantCultureIgnoreCase)) Then
                    Select Case con
                        Case PropertyEnum.Version
                            Version = elemChild.Value
                        Case PropertyEnum.ZenvoRioVersion
                            ZenvoRioVersion = elemChild.Value
                        Case PropertyEnum.Login
                            LoginName = elemChild.Value
                        Case PropertyEnum.PrimaryConnectionString
                            PrimaryConnectionString = elemChild.Value
                        Case PropertyEnum.HistoryConnectionString
                            HistoryConnectionString = elemChild.Value
                        Case PropertyEnum.DatabaseDataPath
                            DatabaseDataPath = elemChild.Value
                        Case PropertyEnum.UserId
                            ' Text that is not a 32-bit integer, such as "abc" or "3000000000",
                            ' leaves UserId unchanged. A parsed 0 is stored but marks the entry as
                            ' not set.
                            Dim iVal As Int32
                            If Int32.TryParse(elemChild.Value, iVal) Then
                                UserId = iVal
                            End If
                        Case PropertyEnum.WorkstationId
                            Dim iVal As Int32
                            If Int32.TryParse(elemChild.Value, iVal) Then
                                WorkstationId = iVal
                            End If
                        Case PropertyEnum.CCILogEnabled
                            ' Boolean.TryParse accepts only true or false, in any case and with
                            ' surrounding spaces. Text such as "1" or "yes" leaves the flag at its
                            ' previous value, which is False by default.
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                CCILogEnabled = blnVal
                            End If
                        Case PropertyEnum.FioLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                FioLogEnabled = blnVal
                            End If
                        Case PropertyEnum.DaysToKeepLogs
                            Dim iVal As Int32
                            If Int32.TryParse(elemChild.Value, iVal) Then
                                DaysToKeepLogs = iVal
                            End If
                        Case PropertyEnum.DbLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                DbLogEnabled = blnVal
                            End If
                        Case PropertyEnum.DbLogCallstackMode
                            ' The three mode entries are converted by the running application's
                            ' rules wrapper, so My.Application.DbRulesWrapper must exist before a
                            ' configuration is parsed.
                            DbLogCallstackMode = My.Application.DbRulesWrapper.ParseDbLogCallstackMode(elemChild.Value)
                        Case PropertyEnum.DbProviderId
                            Dim iVal As Int32
                            If Int32.TryParse(elemChild.Value, iVal) Then
                                Try
                                    ' The number is cast to the provider enum. The DbProviderId
                                    ' setter then decides whether the result counts as a usable
                                    ' provider.
                                    DbProviderId = CType(iVal, EDbProviderId)
                                Catch exx As Exception
                                    DbProviderId = EDbProviderId.Undefined
                                End Try
                            End If
                        Case PropertyEnum.DbConnectionMode
                            DbConnectionMode = My.Application.DbRulesWrapper.ParseDbConnectionMode(elemChild.Value)
                        Case PropertyEnum.TestDbConnectionMode
                            TestDbConnectionMode = My.Application.DbRulesWrapper.ParseTestDbConnectionMode(elemChild.Value)
                        Case PropertyEnum.ObjectLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                ObjectLogEnabled = blnVal
                            End If
                        Case PropertyEnum.InstanceLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                InstanceLogEnabled = blnVal
                            End If
                        Case PropertyEnum.SemLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                SemLogEnabled = blnVal
                            End If
                        Case PropertyEnum.HelperLogEnabled
                            Dim blnVal As Boolean
                            If Boolean.TryParse(elemChild.Value, blnVal) Then
                                HelperLogEnabled = blnVal
                            End If
                    End Select
                    ' Stops scanning enum members once one has matched, because no two members
                    ' share a name.
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Property CCILogEnabled As Boolean
        Get
            Return _cciLogEnabled
        End Get
        Private Set(value As Boolean)
            _cciLogEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' This property is private, so callers reach both connection strings through
    ''' ConnectionString(typeId).
    ''' </summary>
    Private Property PrimaryConnectionString As String
        Get
            Return _primaryConnectionString
        End Get
        Set(value As String)
            ' The value is trimmed before it is stored. A whitespace-only string therefore becomes
            ' empty, leaves the entry marked as not set, and makes IsValid False.
            _primaryConnectionString = value.Trim
            IsPropertyInitialized(PropertyEnum.PrimaryConnectionString) = (PrimaryConnectionString.Length > 0)
        End Set

    End Property

    Private Property HistoryConnectionString As String
        Get
            Return _historyConnectionString
        End Get
        Set(value As String)
            _historyConnectionString = value.Trim
            IsPropertyInitialized(PropertyEnum.HistoryConnectionString) = (HistoryConnectionString.Length > 0)
        End Set
    End Property


    Public Property DatabaseDataPath As String
        Get
            Return _databaseDataPath
        End Get
        Private Set(value As String)
            ' The path follows the same trim rule as the connection strings: "  C:\Data  " is
            ' stored as "C:\Data" and counts as set.
            _databaseDataPath = value.Trim
            IsPropertyInitialized(PropertyEnum.DatabaseDataPath) = (DatabaseDataPath.Length > 0)
        End Set
    End Property

    Public Property FioLogEnabled As Boolean
        Get
            Return _fioLogEnabled
        End Get
        Private Set(value As Boolean)
            _fioLogEnabled = value
        End Set
    End Property

    Public Property InstanceLogEnabled As Boolean
        Get
            Return _instanceLogEnabled
        End Get
        Private Set(value As Boolean)
            _instanceLogEnabled = value
        End Set
    End Property

    Public Property DaysToKeepLogs As Int32
        Get
            Return _daysToKeepLogs
        End Get
        Private Set(value As Int32)
            _daysToKeepLogs = value
        End Set
    End Property

    Public Property DbLogEnabled As Boolean
        Get
            Return _dbLogEnabled
        End Get
        Private Set(value As Boolean)
            _dbLogEnabled = value
        End Set
    End Property

    Public Property DbConnectionMode As ClientDbConnectionModeIdEnum
        Get
            Return _dbConnectionMode
        End Get
        Private Set(value As ClientDbConnectionModeIdEnum)
            _dbConnectionMode = value
        End Set
    End Property

    Public Property DbLogCallstackMode As ClientDbLogCallstackModeIdEnum
        Get
            Return _dbLogCallstackMode
        End Get
        Private Set(value As ClientDbLogCallstackModeIdEnum)
            _dbLogCallstackMode = value
        End Set
    End Property

    Public Property DbProviderId As EDbProviderId
        Get
            Return _dbProviderId
        End Get
        Private Set(value As EDbProviderId)
            _dbProviderId = value
            ' Only MicrosoftAccess and MicrosoftSqlServer count as set. Any other value, including
            ' Undefined, leaves the required DbProviderId entry unset and IsValid False.
            Select Case DbProviderId
                Case EDbProviderId.MicrosoftAccess, EDbProviderId.MicrosoftSqlServer
                    IsPropertyInitialized(PropertyEnum.DbProviderId) = True
                Case Else
                    IsPropertyInitialized(PropertyEnum.DbProviderId) = False
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Unlike most settings, this one has a public setter. It can be changed after parsing without
    ''' affecting IsValid.
    ''' </summary>
    Public Property TestDbConnectionMode As ClientTestDbConnectionModeIdEnum
        Get
            Return _testDbConnectionMode
        End Get
        Set(value As ClientTestDbConnectionModeIdEnum)
            _testDbConnectionMode = value
        End Set
    End Property

    Public Property ObjectLogEnabled As Boolean
        Get
            Return _objectLogEnabled
        End Get
        Private Set(value As Boolean)
            _objectLogEnabled = value
        End Set
    End Property

    Public Property SemLogEnabled As Boolean
        Get
            Return _semLogEnabled
        End Get
        Private Set(value As Boolean)
            _semLogEnabled = value
        End Set
    End Property

    Public Property HelperLogEnabled As Boolean
        Get
            Return _helperLogEnabled
        End Get
        Set(value As Boolean)
            _helperLogEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' No PropertyEnum member maps to this flag, so parsing never sets it. It stays False unless a
    ''' caller assigns it through the public setter.
    ''' </summary>
    Public Property DragLogEnabled As Boolean
        Get
            Return _dragLogEnabled
        End Get
        Set(value As Boolean)
            _dragLogEnabled = value
        End Set
    End Property

    Public Property UserId As Integer
        Get
            Return _userId
        End Get
        Private Set(value As Integer)
            _userId = value
            ' Zero counts as not provided. A file containing <UserId>0</UserId> fails validation
            ' just like one without the element.
            IsPropertyInitialized(PropertyEnum.UserId) = (UserId <> 0)
        End Set
    End Property

    Public Property WorkstationId As Integer
        Get
            Return _workstationId
        End Get
        Private Set(value As Integer)
            _workstationId = value
            ' Follows the same rule as UserId: only a non-zero id counts as set.
            IsPropertyInitialized(PropertyEnum.WorkstationId) = (WorkstationId <> 0)
        End Set
    End Property

    Public Property Version As String
        Get
            Return _version
        End Get
        Private Set(value As String)
            ' The raw text is stored untrimmed, but both this check and IsVersionValid trim it, so
            ' " 7.3.266 " is accepted.
            _version = value
            IsPropertyInitialized(PropertyEnum.Version) = (Version.Trim.Length > 0)
        End Set
    End Property

    Public Property ZenvoRioVersion As String
        Get
            Return _zenvoRioVersion
        End Get
        Private Set(value As String)
            _zenvoRioVersion = value
            ' Within this class, the text only needs to be non-blank to count as set; it is never
            ' compared with a required value.
            IsPropertyInitialized(PropertyEnum.ZenvoRioVersion) = (ZenvoRioVersion.Trim.Length > 0)
        End Set
    End Property

    ''' <summary>
    ''' Computed on first read and then cached. The required entries are Version,
    ''' ZenvoRioVersion, both connection strings, DatabaseDataPath, WorkstationId, UserId
    ''' and DbProviderId. The first required entry that is not set makes the result False.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' Required entries are checked in PropertyEnum order, and the loop exits at the first
            ' unset one, printing its name to the debug output. Optional entries reset the running
            ' result to True, but this does no harm because any failure has already left the loop.
            ' For example, if everything is present except WorkstationId, the loop stops there and
            ' the result is False.
            If Not _initializedIsValid Then
                For Each ePropertyId As PropertyEnum In [Enum].GetValues(GetType(PropertyEnum))
                    Select Case ePropertyId
                        Case PropertyEnum.Login, PropertyEnum.SetupTracing, PropertyEnum.CCILogEnabled, PropertyEnum.FioLogEnabled,
                            PropertyEnum.ObjectLogEnabled, PropertyEnum.InstanceLogEnabled, PropertyEnum.SemLogEnabled, PropertyEnum.HelperLogEnabled,
                            PropertyEnum.DaysToKeepLogs, PropertyEnum.DbLogEnabled, PropertyEnum.DbConnectionMode, PropertyEnum.TestDbConnectionMode,
                            PropertyEnum.DbLogCallstackMode

                            'these are not needed or considered in the validity of the config file
                            _isValid = True
                        Case Else
                            _isValid = IsPropertyInitialized(ePropertyId)
                            If (Not _isValid) Then
                                Debug.Print("Invalid configuration property: " & ePropertyId.ToString)
                                Exit For
                            End If
                    End Select
                Next
                ' The cache is marked as computed even when the result is False, so later reads
                ' return it without rechecking.
                _initializedIsValid = True
            End If
            Return _isValid
        End Get
    End Property

    Public ReadOnly Property IsVersionValid As Boolean
        Get
            'check to see if file version matches required version
            If Version.Trim.Length = 0 Then
                ' A blank Version fails at once instead of being compared.
                Return False
            End If
            Return strcRequiredConfigurationFileVersion.Equals(Version.Trim, StringComparison.InvariantCultureIgnoreCase)
        End Get
    End Property


    Private Property IsPropertyInitialized(ep As PropertyEnum) As Boolean
        Get
            ' Values outside the array bounds read as False instead of throwing. SetupTracing
            ' always reads as True, because no setter ever marks it.
            If ep >= _isPropertyInitialized.GetLowerBound(0) And ep <= _isPropertyInitialized.GetUpperBound(0) Then
                Select Case ep
                    Case PropertyEnum.SetupTracing
                        Return True
                    Case Else
                        Return _isPropertyInitialized(ep)
                End Select
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Writes with an out-of-range value are ignored.
            If ep >= _isPropertyInitialized.GetLowerBound(0) And ep <= _isPropertyInitialized.GetUpperBound(0) Then
                _isPropertyInitialized(ep) = value
            End If
        End Set
    End Property

    Public Property LoginName As String
        Get
            Return _loginName
        End Get
        Private Set(value As String)
            _loginName = value
        End Set
    End Property

    Public Overrides ReadOnly Property ConnectionString(typeId As DbConfiguration.EDbTypeId) As String
        Get
            ' Only the primary and history databases have connection strings. Any other EDbTypeId
            ' throws ArgumentOutOfRangeException naming typeId.
            Select Case typeId
                Case EDbTypeId.HistoryDb
                    Return HistoryConnectionString
                Case EDbTypeId.PrimaryDb
                    Return PrimaryConnectionString
                Case Else
                    Throw New ArgumentOutOfRangeException("typeId", typeId, "undefined enumeration value")
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Returns this same instance, typed as its base class.
    ''' </summary>
    Public ReadOnly Property DbConfig As DbConfiguration
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Gives base-class code the provider parsed from the file. When the entry is absent, this is
    ''' the zero value of EDbProviderId.
    ''' </summary>
    Public Overrides ReadOnly Property BaseDbProviderId As EDbProviderId
        Get
            Return DbProviderId
        End Get
    End Property
End Class
