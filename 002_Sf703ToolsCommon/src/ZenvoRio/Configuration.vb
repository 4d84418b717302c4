Option Explicit On
Option Strict On

Option Infer Off

Imports Sf703ToolsCommon
Imports SfMdi703DbRules.DbRulesWrapper

Namespace ZenvoRio

#Region " CONFIGURATION "

    ''' <summary>
    ''' Settings are read through two caches that are built on first use. PropertyDefinitions maps a
    ''' PropertyIdEnum member name to its catalogue row from TryGetSettings. PropertyEntries maps an
    ''' entry name to the entry that holds the setting's value. A public property calls
    ''' NormalProperty or IndexedProperty, which finds or creates the entry, and then converts its
    ''' Value with ToInteger, ToBoolean or ToDateTime. Each instance from Create has its own caches.
    ''' Nothing in this class removes a cached item, so an entry lasts as long as its Configuration.
    ''' </summary>
    Public Class Configuration
        ''' <summary>
        ''' 5 * 3 * 100 = 1500. Both status-check defaults follow CheckQueueIntervalDefault, so
        ''' changing that constant moves both of them. VB resolves a constant declared further down.
        ''' </summary>
        Public Const CommEngineStatusCheckIntervalDefault As Integer = CheckQueueIntervalDefault * 3 * 100
        Public Const CommHelperStatusCheckIntervalDefault As Integer = CheckQueueIntervalDefault * 3 * 100
        ''' <summary>
        ''' This constant is private, but the two public status-check constants are built from it,
        ''' so outside code sees it only through them. The catalogue also uses it directly as the
        ''' CheckQueueInterval default, 5.
        ''' </summary>
        Private Const CheckQueueIntervalDefault As Integer = 5
        ''' <summary>
        ''' 1024 * 1024 = 1048576. The catalogue default is 20 times this, i.e. 20971520.
        ''' </summary>
        Private Const DbSizeThresholdWarningMin As Integer = 1024 * 1024
        ''' <summary>
        ''' Also serves as the default for AutoImportMachineEventExcelInterval and
        ''' PacketsImportInterval, so changing it changes those defaults too.
        ''' </summary>
        Private Const EMailRemoteServiceTimeoutMin As Integer = 10
        ''' <summary>
        ''' Default for both DncFileGenerateMinimumNameWidth and DocumentGenerateMinimumNameWidth.
        ''' </summary>
        Private Const GenerateMinimumNameWidthMin As Integer = 4


        ''' <summary>
        ''' The catalogue default for DncFileImportManualRule is ShowDialog.
        ''' </summary>
        Public Enum SystemImportManualRuleEnum
            ''' <summary>
            ''' The first member is 0. A variable of this type that was never assigned therefore
            ''' reads as UseResourceCollectionConfiguration, not as the ShowDialog default that the
            ''' catalogue stores.
            ''' </summary>
            UseResourceCollectionConfiguration = 0
            AcceptDefault = 1
            ShowDialog = 2
        End Enum

        Public Enum DncFileAfterDownloadRuleEnum
            ''' <summary>
            ''' NoAction is 0, the value any unassigned variable of this enum holds. The catalogue
            ''' has no row that names this enum, so any default for it has to come from the code
            ''' that uses it.
            ''' </summary>
            NoAction = 0
            MarkItemAsNotAvailableForDownload = 1
            DeleteItemAutomatically = 2
        End Enum

        ''' <summary>
        ''' The catalogue default for both manual file disposition settings is Keep (2), the last
        ''' member and not the zero member. A stored 0 therefore means Delete, not the default.
        ''' </summary>
        Public Enum AfterImportActionEnum
            Delete = 0
            Move = 1
            Keep = 2
        End Enum

        ''' <summary>
        ''' Numbering starts at 1; zero is not a named member. The catalogue default is
        ''' SaxCommStudio.
        ''' </summary>
        Public Enum SerialPortControlTypeEnum
            ''' <summary>
            ''' No member is 0, so an unassigned variable of this type holds 0, which matches no
            ''' member, and [Enum].IsDefined returns False for it. Code that validates this setting
            ''' must not treat 0 as a valid choice.
            ''' </summary>
            SaxCommStudio = 1
            SaxComm8 = 2
        End Enum

        Public Enum DncFileGenerateNameModeEnum
            ''' <summary>
            ''' The catalogue stores DncFileGenerateNameMode as cciDT_AutoInc with CreateNextVersion
            ''' (0) as its default. The EMail enums below are stored as cciDT_LongInt, so the data
            ''' type is set row by row, not by what kind of value the setting holds.
            ''' </summary>
            CreateNextVersion = 0
            GenerateNewName = 1
            PromptUser = 2
        End Enum

        ''' <summary>
        ''' Values 1 and 2 carry the same names as in DncFileAfterDownloadRuleEnum. Value 0 is this
        ''' enum's own first choice and is the catalogue default.
        ''' </summary>
        Public Enum DncFileSystemAfterDownloadRuleEnum
            ''' <summary>
            ''' Stored as cciDT_LongInt under "DNC File System After Download Rule". A stored number
            ''' is mapped back to a member by its value, so renumbering these members changes what
            ''' existing numbers mean.
            ''' </summary>
            cciSADR_EvaluateResourceCollectionAfterDownloadRule = 0
            cciSADR_MarkItemAsNotAvailableForDownload = 1
            cciSADR_DeleteItemAutomatically = 2
        End Enum


        Public Enum EMailDeliveryModeEnum
            ''' <summary>
            ''' EMailDeliveryMode stores the member's Integer value, and RemoteSmtpService (0) is
            ''' the catalogue default. Adding a member in front of it would shift both numbers and
            ''' make the default point at a different mode.
            ''' </summary>
            RemoteSmtpService = 0
            LocalPickupDirectory = 1
        End Enum

        Public Enum EMailCompressRuleEnum
            ''' <summary>
            ''' The catalogue default for EMailCompressRule is StandardZIP (0), stored under the
            ''' field name "E-Mail Compress Rule".
            ''' </summary>
            StandardZIP = 0
            SelfExtracting = 1
        End Enum

        Public Enum RRCVersionDownloadModeEnum
            ''' <summary>
            ''' This setting is stored under the field name "CCL Version Download Mode", which does
            ''' not contain the enum name. Searches for the entry key must use that text. The
            ''' default is LastAbsolute (0).
            ''' </summary>
            LastAbsolute = 0
            LastAssigned = 1
        End Enum

        ''' <summary>
        ''' Undefined (-1) is the catalogue default for BrandType.
        ''' </summary>
        Public Enum ActivationIntervalTypeEnum
            ''' <summary>
            ''' Undefined is negative, so 0 is already a real choice (NewDb). Code that checks
            ''' whether a brand type has been set must compare against -1, not 0.
            ''' </summary>
            Undefined = -1
            NewDb = 0
            MovedDb = 1
            RestrictedDb = 2
        End Enum

        Public Enum ReportFilterStartOfDayTimeStyleIdEnum
            ''' <summary>
            ''' The setting that uses this enum is stored as "Report Filter Preferred Start Of Day
            ''' Time". That name is close to "Report Filter Start Time Of Day", which holds the time
            ''' itself, so check which row you are editing.
            ''' </summary>
            Standard = 0
            ReportStartOfDay = 1
        End Enum

        ''' <summary>
        ''' The catalogue assigns the enum member directly, not this constant. Changing the constant
        ''' alone does not change the default stored for the setting.
        ''' </summary>
        Public Const ReportFilterStartOfDayTimeStyleDefault As ReportFilterStartOfDayTimeStyleIdEnum = ReportFilterStartOfDayTimeStyleIdEnum.Standard

        Public Enum ReportFilterDayOfWeekIdEnum
            ''' <summary>
            ''' The numbering matches System.DayOfWeek, where Sunday is also 0 and Saturday 6. A
            ''' CType between the two enums therefore keeps the same day.
            ''' </summary>
            Sunday = 0
            Monday = 1
            Tuesday = 2
            Wednesday = 3
            Thursday = 4
            Friday = 5
            Saturday = 6
        End Enum

        ''' <summary>
        ''' TryGetSettings reads none of the ReportFilter...Default constants, this one or those
        ''' that follow. Each catalogue row names the enum member itself, so changing a constant
        ''' without changing its row leaves the two out of step.
        ''' </summary>
        Public Const ReportFilterFirstDayOfWeekDefault As ReportFilterDayOfWeekIdEnum = ReportFilterDayOfWeekIdEnum.Sunday

        Public Enum ReportFilterYearQuarterMonthStyleIdEnum
            ''' <summary>
            ''' Calendar (0) is both the catalogue default and the value of an unassigned variable
            ''' of this enum.
            ''' </summary>
            Calendar = 0
            Fiscal = 1
        End Enum

        Public Const ReportFilterYearQuarterMonthStyleDefault As ReportFilterYearQuarterMonthStyleIdEnum = ReportFilterYearQuarterMonthStyleIdEnum.Calendar

        Public Enum ReportFilterFiscalYearNumberRuleIdEnum
            FirstMonth = 0
            LastMonth = 1
        End Enum

        Public Const ReportFilterFiscalYearNumberRuleDefault As ReportFilterFiscalYearNumberRuleIdEnum = ReportFilterFiscalYearNumberRuleIdEnum.FirstMonth

        ''' <summary>
        ''' Value n names the period starting in month n + 1, e.g. 3 = AprilToMarch.
        ''' </summary>
        Public Enum ReportFilterFiscalYearPeriodIdEnum
            ''' <summary>
            ''' There are twelve members, 0 to 11, one per starting month. A stored number outside
            ''' that range still passes through the Integer property ReportFilterFiscalYearPeriod
            ''' unchanged, because nothing there checks the range.
            ''' </summary>
            JanuaryToDecember = 0
            FebruaryToJanuary = 1
            MarchToFebruary = 2
            AprilToMarch = 3
            MayToApril = 4
            JuneToMay = 5
            JulyToJune = 6
            AugustToJuly = 7
            SeptemberToAugust = 8
            OctoberToSeptember = 9
            NovemberToOctober = 10
            DecemberToNovember = 11
        End Enum

        Public Const ReportFilterFiscalYearPeriodDefault As ReportFilterFiscalYearPeriodIdEnum = ReportFilterFiscalYearPeriodIdEnum.JanuaryToDecember

        Public Enum ReportFilterFiscalYearStyleIdEnum
            ''' <summary>
            ''' Only the first style, value 0, counts months from day one. The other four are
            ''' week-based, which is where the quarter week-length settings below apply.
            ''' </summary>
            StartWithNamedMonthFirstDayOfMonth = 0
            FiscalYearStartsWithNamedMonthFirstWeekContaining4Days = 1
            FiscalYearStartsWithNamedMonthFirstFullWeek = 2
            FiscalYearEndsWithNamedMonthLastFullWeek = 3
            FiscalYearEndsWithNamedMonthNearestWeekday = 4
        End Enum

        Public Const ReportFilterFiscalYearStyleDefault As ReportFilterFiscalYearStyleIdEnum = ReportFilterFiscalYearStyleIdEnum.StartWithNamedMonthFirstDayOfMonth

        Public Enum ReportFilterFiscalQuarterMonthLengthsIdEnum
            ''' <summary>
            ''' Each pattern adds up to 13 weeks per quarter, e.g. 4 + 4 + 5 = 13.
            ''' </summary>
            Weeks_4_4_5 = 0
            ''' <summary>
            ''' Four quarters of 13 weeks give 4 × 13 = 52 weeks in a normal fiscal year.
            ''' </summary>
            Weeks_4_5_4 = 1
            Weeks_5_4_4 = 2
        End Enum

        Public Const ReportFilterFiscalQuarterMonthLengthsDefault As ReportFilterFiscalQuarterMonthLengthsIdEnum = ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_4_4_5

        Public Enum ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum
            ''' <summary>
            ''' Each long fourth-quarter pattern adds up to 14 weeks, e.g. 4 + 5 + 5 = 14.
            ''' </summary>
            Weeks_4_5_5 = 0
            ''' <summary>
            ''' With a long fourth quarter the year totals 13 + 13 + 13 + 14 = 53 weeks. The long
            ''' pattern is a separate setting and is not derived from
            ''' ReportFilterFiscalQuarterMonthLengths.
            ''' </summary>
            Weeks_5_4_5 = 1
            Weeks_5_5_4 = 2
        End Enum

        Public Const ReportFilterLongFiscal4thQuarterMonthLengthsDefault As ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum = ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_4_5_5

        ''' <summary>
        ''' Members after CustomProperty are numbered from 1 in declaration order. Definitions are
        ''' cached under the member name and Case Else uses that name as the field name, so renaming
        ''' a member changes its key; inserting one renumbers all members after it.
        ''' </summary>
        Private Enum PropertyIdEnum
            ''' <summary>
            ''' Zero belongs to custom definitions. TryGetSettings returns False for it, so
            ''' GetItemByPropertyId(CustomProperty) returns Nothing on every call and never caches
            ''' anything under "CustomProperty".
            ''' </summary>
            CustomProperty = 0
            HistoryEnabled
            AutoImportReadInterval
            AutoImportReportCharSepSeparator
            AutoImportReportCharSepQuote
            AutoImportReportEnabled
            AutoImportReportFile
            AutoImportReportIncremental
            AutoImportReportInterval
            AutoImportReportType
            AutoImportReportUseDateFmt
            AutoImportReportUseNumberFmt
            DbSizeThresholdWarning
            DncCommCloseWithMainUI
            DncFileForceNamesToUpperCase
            DncFileGenerateMinimumNameWidth
            DocumentGenerateMinimumNameWidth
            DncFileGenerateNameMode
            DncFileGenerateNames
            DocumentGenerateNames
            DncFileImportAutoTruncateExtension
            DncFileImportManualTruncateExtension
            DncFileImportManualGenerateName
            DocumentImportManualTruncateExtension
            DocumentImportManualGenerateName
            DncFileImportUseImportObjectId
            DncFileRequireSingleVersion
            DncFileSingleVersionKeep
            DncFilePrintCustomHeaderFirstPageOnly
            DncFilePrintCustomHeaderText
            DncFilePrintIncludeCustomHeader
            DncFilePrintIncludeSearchCriteria
            DncFilePrintSearchCriteriaFirstPageOnly
            PacketsAllowDNCFiles
            PacketsRequireSingleDocumentVersion
            PacketsRequireSinglePacketVersion
            PacketsAllowUncontrolled
            PacketsDisplayMode
            PacketsDocumentSingleVersionKeep
            PacketsImportInterval
            PacketsImportTruncateExtension
            PacketsImportUseImportObjectId
            PacketsStartAutoVueAtStartup
            PacketsUseAutoVue
            ''' <summary>
            ''' DbVersion counts as 44 in this order, because HistoryEnabled is 1 and each member
            ''' adds one. Code that keeps these numbers breaks if a member is inserted above it.
            ''' </summary>
            DbVersion
            CheckQueueInterval
            CommEngineStatusCheckInterval
            CommHelperStatusCheckInterval
            DbMajor
            DbMinor
            DbRevision
            CompatibleMajor
            CompatibleMinor
            CompatibleRevision
            DncFileImportManualFileDisposition
            DocumentImportManualFileDisposition
            DncFileFilenames
            DncFileArchiveFilenames
            DocumentFilenames
            DocumentArchiveFilenames
            DocumentForceNamesToUpperCase
            PacketForceNamesToUpperCase
            ApprovalEnabled
            RRCVersionDownloadMode
            RRCSendOnlyApproved
            DncFileRightsIntersect
            DocumentRightsIntersect
            PacketRightsIntersect
            AllowEditMachineParametersWhileQueueFull
            RemoteCommandRequiresOperatorId
            EMailLocalPickupDirectory
            EMailDeliveryMode
            EMailRemoteServiceName
            EMailRemoteServiceTimeout
            RRCEmailEnabled
            EMailDefaultSender
            ''' <summary>
            ''' RRCDefaultEnablingPropertyId is the only member whose catalogue row is Indexed. Ask
            ''' for it through GetIndexedEntry; GetNormalEntry returns Nothing for it.
            ''' </summary>
            RRCDefaultEnablingPropertyId
            BrandType
            BrandTimestampUTC
            BrandHostDiskSerialNumberCurrent
            BrandLicenseValid
            BrandLicenseId
            BrandLicensedTimestampUTC
            BrandLicenseValidationCode
            BrandActivationKey
            BrandValue
            BrandHostDiskSerialNumberOriginal
            IsCleanConversion
            ActivationValidation
            PacketAllowAssignToResourceCollection
            DncFileAllowDeleteOrPurgeFromArchive
            DocumentAllowDeleteOrPurgeFromArchive
            DncFileSystemAfterDownloadRule
            SerialPortControlType
            DncFileImportManualRule
            MachineEventMonitorStatusEnabled
            MachineEventMonitorStatusDataItemId
            PacketsAllowChildPackets
            EMailSubjectHeaderOpenDelimiter
            EMailSubjectHeaderCloseDelimiter
            EMailCompressRule
            AutoImportMachineEventExcelInterval
            EMailSendAuthenticationRequired
            EMailSendAuthenticationUsesSPA
            EMailSendAuthenticationUserName
            EMailSendAuthenticationPassword
            DncFileEnableFileTransferLogging
            ReportFilterPreferredStartOfDayTimeStyle
            ReportFilterStartOfDayTime
            ReportFilterFirstDayOfWeek
            ReportFilterYearQuarterMonthPreferredStyle
            ReportFilterFiscalYearNumberRule
            ReportFilterFiscalYearPeriod
            ReportFilterFiscalYearStyle
            ReportFilterFiscalQuarterMonthLengths
            ReportFilterLongFiscal4thQuarterMonthLengths
            DatabaseCreatedUTC
            ''' <summary>
            ''' DatabaseCreatedValidationCode is the last member, 117 in this order. A new member
            ''' added after it keeps every existing number.
            ''' </summary>
            DatabaseCreatedValidationCode
        End Enum

        ''' <summary>
        ''' One catalogue row: the stored field name, data type, default value, fetch flag and
        ''' whether the setting has one value or one per index.
        ''' </summary>
        Private Class PropertyDefinition
            ''' <summary>
            ''' The parameterless constructor is private and nothing in the class calls it. Code
            ''' outside the class cannot make a blank definition that bypasses Create.
            ''' </summary>
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Private, so instances come only through Create, which validates every argument
            ''' first.
            ''' </summary>
            Private Sub New(ByVal propertyId As PropertyIdEnum, ByVal fieldName As String, ByVal typeId As EDbDataTypeEnum, ByVal defaultValue As Object, ByVal alwaysFetch As Boolean, ByVal entryType As EntryTypeEnum)
                ' The assignments below go through the private setters. The TypeId setter repeats
                ' the IsDefined check, but on this path Create has already rejected undefined
                ' types, so that fallback is not used here.
                MyBase.New()
                Me.PropertyId = propertyId
                Me.FieldName = fieldName
                Me.TypeId = typeId
                Me.DefaultValue = defaultValue
                Me.AlwaysFetch = alwaysFetch
                Me.EntryType = entryType
            End Sub

            ''' <summary>
            ''' Normal means one value per setting, with the entry keyed by FieldName. Indexed means
            ''' one value per Integer index, with the entry keyed by FieldName, a space and the
            ''' index.
            ''' </summary>
            Public Enum EntryTypeEnum
                Normal = 0
                Indexed
            End Enum

            ''' <summary>
            ''' Returns Nothing instead of throwing when the id, data type or entry type is not a
            ''' defined member, when the field name is blank after trimming, or when the default is
            ''' Nothing or DBNull. Every PropertyDefinition therefore carries a real default value.
            ''' </summary>
            Private Shared Function Create(ByVal propertyId As PropertyIdEnum, ByVal fieldName As String, ByVal typeId As EDbDataTypeEnum, ByVal defaultValue As Object, ByVal alwaysFetch As Boolean, ByVal entryType As EntryTypeEnum) As PropertyDefinition
                ' The checks run in order and the first one that fails returns Nothing. The caller
                ' gets no sign of which argument was rejected, only a missing definition.
                If Not [Enum].IsDefined(GetType(PropertyIdEnum), propertyId) Then
                    Return Nothing
                ElseIf (fieldName.Trim.Length = 0) Then
                    Return Nothing
                ElseIf Not [Enum].IsDefined(GetType(EDbDataTypeEnum), typeId) Then
                    Return Nothing
                ElseIf (defaultValue Is Nothing) Then
                    Return Nothing
                ElseIf (IsDBNull(defaultValue)) Then
                    Return Nothing
                ElseIf Not [Enum].IsDefined(GetType(EntryTypeEnum), entryType) Then
                    Return Nothing
                Else
                    ' Only the emptiness test uses the trimmed text. The stored FieldName is the
                    ' argument as given, so a name with extra spaces keeps them and they become
                    ' part of the entry key.
                    Return New PropertyDefinition(propertyId, fieldName, typeId, defaultValue, alwaysFetch, entryType)
                End If
            End Function

            ''' <summary>
            ''' All custom definitions share the id CustomProperty, so they cannot be told apart by
            ''' id, only by field name.
            ''' </summary>
            Public Shared Function CreateCustomProperty(ByVal fieldName As String, ByVal typeId As EDbDataTypeEnum, ByVal defaultValue As Object, ByVal alwaysFetch As Boolean, ByVal entryType As EntryTypeEnum) As PropertyDefinition
                ' Custom definitions pass through the same checks as catalogue rows. A custom
                ' field name must therefore be non-blank and its default must be neither Nothing
                ' nor DBNull.
                Return Create(PropertyIdEnum.CustomProperty, fieldName, typeId, defaultValue, alwaysFetch, entryType)
            End Function

            ''' <summary>
            ''' The initial values below are the fallbacks for any field a case in TryGetSettings
            ''' leaves unset: string type, DBNull default, no always-fetch, Normal entry.
            ''' </summary>
            Public Shared Function CreateByPropertyId(ByVal pid As PropertyIdEnum) As PropertyDefinition
                Dim fieldName As String = ""
                Dim typeId As EDbDataTypeEnum = EDbDataTypeEnum.cciDT_ReasonableString
                Dim defaultValue As Object = System.DBNull.Value
                Dim alwaysFetch As Boolean = False
                Dim entryType As EntryTypeEnum = EntryTypeEnum.Normal
                ' TryGetSettings fills these locals through ByRef. For example, CheckQueueInterval
                ' sets "Check Queue Interval", cciDT_LongInt and 5, and leaves alwaysFetch False
                ' and entryType Normal; Create then builds the definition from those five values.
                If TryGetSettings(pid, fieldName, typeId, defaultValue, alwaysFetch, entryType) Then
                    Return Create(pid, fieldName, typeId, defaultValue, alwaysFetch, entryType)
                Else
                    ' This branch is reached for CustomProperty and for a number outside
                    ' PropertyIdEnum, for example CType(500, PropertyIdEnum). Create is never
                    ' called for those.
                    Return Nothing
                End If
            End Function

            ''' <summary>
            ''' Fills the ByRef arguments from the built-in catalogue. Returns False only for an
            ''' undefined id or CustomProperty; every other id returns True, and the Case Else row
            ''' covers ids without their own case. Arguments a case does not assign keep the
            ''' caller's values. No case sets alwaysFetch, so every built-in definition has
            ''' AlwaysFetch False.
            ''' </summary>
            Private Shared Function TryGetSettings(ByVal propertyId As PropertyIdEnum, ByRef fieldName As String, ByRef typeId As EDbDataTypeEnum, ByRef defaultValue As Object, ByRef alwaysFetch As Boolean, ByRef entryType As EntryTypeEnum) As Boolean
                If Not [Enum].IsDefined(GetType(PropertyIdEnum), propertyId) Then
                    Return False
                ElseIf (propertyId = PropertyIdEnum.CustomProperty) Then
                    Return False
                Else
                    ' Each case assigns fieldName, typeId and defaultValue. Only the
                    ' RRCDefaultEnablingPropertyId case also changes entryType, so every other row
                    ' stays Normal.
                    Select Case propertyId

                        ' The six version-number rows share type cciDT_AutoInc and default 0. A
                        ' version that has no stored value reads as 0 through ToInteger.
                        Case PropertyIdEnum.DbMajor
                            ' The text given to fieldName is the key GetNormalEntry uses for the
                            ' entry and the Name it reports. Changing the text of any row changes
                            ' that key, while the definition cache stays keyed by the enum member
                            ' name.
                            fieldName = "Database Major"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.DbMinor
                            fieldName = "Database Minor"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.DbRevision
                            fieldName = "Database Revision"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.CompatibleMajor
                            fieldName = "Compatible Major"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.CompatibleMinor
                            fieldName = "Compatible Minor"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.CompatibleRevision
                            fieldName = "Compatible Revision"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = 0
                        Case PropertyIdEnum.CommEngineStatusCheckInterval
                            fieldName = "Comm Engine Status Check Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = CommEngineStatusCheckIntervalDefault
                        Case PropertyIdEnum.CommHelperStatusCheckInterval
                            fieldName = "Comm Helper Status Check Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = CommHelperStatusCheckIntervalDefault
                        Case PropertyIdEnum.CheckQueueInterval
                            fieldName = "Check Queue Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = CheckQueueIntervalDefault
                        ' The entry is keyed "DNC Database Version", while the definition is
                        ' cached as "DbVersion". The two caches use different text for the same
                        ' setting.
                        Case PropertyIdEnum.DbVersion
                            fieldName = "DNC Database Version"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.HistoryEnabled
                            ' The field name and member name differ here. The entry key is
                            ' "Activity Logging Enabled", not "HistoryEnabled".
                            fieldName = "Activity Logging Enabled"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.ApprovalEnabled
                            fieldName = "Approval Enabled"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.AutoImportReadInterval
                            fieldName = "Automatic Import Read Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = 0
                        Case PropertyIdEnum.AutoImportReportCharSepSeparator
                            fieldName = "Automatic Import Report Separator-Character Separator"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ","
                        Case PropertyIdEnum.AutoImportReportCharSepQuote
                            fieldName = "Automatic Import Report Separator-Character Quote"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            ' The literal """" is one double-quote character, because VB doubles a
                            ' quote inside a string. The default quote is therefore the single
                            ' character ".
                            defaultValue = """"
                        Case PropertyIdEnum.AutoImportReportEnabled
                            fieldName = "Automatic Import Report Enabled"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.AutoImportReportFile
                            fieldName = "Automatic Import Report File"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.AutoImportReportIncremental
                            fieldName = "Automatic Import Report Incremental"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.AutoImportReportInterval
                            fieldName = "Automatic Import Report Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            ' 10 * 60 = 600 seconds.
                            defaultValue = 10 * 60 'ten minutes
                        Case PropertyIdEnum.AutoImportMachineEventExcelInterval
                            fieldName = "Automatic Import Machine Event Excel Interval"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = EMailRemoteServiceTimeoutMin
                        Case PropertyIdEnum.AutoImportReportType
                            fieldName = "Automatic Import Report Type"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            ' The default is the text member of the PrintFileTypeConstants
                            ' enumeration, stored as cciDT_AutoInc. It is not taken from any enum
                            ' declared in this class.
                            defaultValue = Crystal.PrintFileTypeConstants.crptText
                        Case PropertyIdEnum.AutoImportReportUseDateFmt
                            fieldName = "Automatic Import Report Use Date Format"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.AutoImportReportUseNumberFmt
                            fieldName = "Automatic Import Report Use Number Format"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.DbSizeThresholdWarning
                            fieldName = "Database Size Threshold Warning"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            ' 20 * 1048576 = 20971520.
                            defaultValue = 20 * DbSizeThresholdWarningMin
                        Case PropertyIdEnum.DncCommCloseWithMainUI
                            fieldName = "DncComm Closes When Main User Interface Closes"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.AllowEditMachineParametersWhileQueueFull
                            fieldName = "Allow Edit Machine Parameters While Queue Full"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.RemoteCommandRequiresOperatorId
                            fieldName = "Remote Command Requires Operator Id"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.EMailDeliveryMode
                            fieldName = "E-Mail Delivery Mode"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = EMailDeliveryModeEnum.RemoteSmtpService
                        Case PropertyIdEnum.EMailCompressRule
                            fieldName = "E-Mail Compress Rule"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = EMailCompressRuleEnum.StandardZIP
                        Case PropertyIdEnum.EMailRemoteServiceName
                            fieldName = "E-Mail Remote Service Name"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.EMailLocalPickupDirectory
                            fieldName = "E-Mail Local Pickup Directory"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.EMailRemoteServiceTimeout
                            fieldName = "E-Mail Remote Service Timeout"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = EMailRemoteServiceTimeoutMin
                        Case PropertyIdEnum.RRCEmailEnabled
                            fieldName = "Remote Command Email Enabled"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.EMailDefaultSender
                            fieldName = "E-Mail Default Sender"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.DncFileForceNamesToUpperCase
                            fieldName = "DncFile Force Names To Upper Case"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.DncFileGenerateMinimumNameWidth
                            fieldName = "DncFile Generate Minimum Name Width"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = GenerateMinimumNameWidthMin
                        Case PropertyIdEnum.DocumentGenerateMinimumNameWidth
                            fieldName = "Document Generate Minimum Name Width"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = GenerateMinimumNameWidthMin
                        Case PropertyIdEnum.DncFileGenerateNameMode
                            fieldName = "DncFile Generate Name Mode"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            ' Although this value is a member of DncFileGenerateNameModeEnum, the
                            ' row stores it as cciDT_AutoInc, not cciDT_LongInt as the EMail mode
                            ' rows do.
                            defaultValue = DncFileGenerateNameModeEnum.CreateNextVersion
                        Case PropertyIdEnum.DncFileImportManualFileDisposition
                            fieldName = "DncFile Import Manual File Disposition"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            ' The default is Keep (2), the same as for the document disposition
                            ' row below. The two settings are separate entries and can differ once
                            ' stored.
                            defaultValue = AfterImportActionEnum.Keep
                        Case PropertyIdEnum.DocumentImportManualFileDisposition
                            fieldName = "Document Import Manual File Disposition"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = AfterImportActionEnum.Keep
                        Case PropertyIdEnum.DncFileGenerateNames
                            fieldName = "DncFile Generate Names"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DocumentGenerateNames
                            fieldName = "Document Generate Names"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileImportAutoTruncateExtension
                            ' The stored name leaves out "Auto" ("DncFile Import Truncates
                            ' Extension"), so it cannot be found by searching for the member name.
                            fieldName = "DncFile Import Truncates Extension"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileImportManualTruncateExtension
                            fieldName = "DncFile Import Manual Truncates Extension"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileImportManualGenerateName
                            fieldName = "DncFile Import Manual Generates Name"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DocumentImportManualTruncateExtension
                            fieldName = "Document Import Manual Truncates Extension"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DocumentImportManualGenerateName
                            fieldName = "Document Import Manual Generates Name"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileImportUseImportObjectId
                            fieldName = "DncFile Import Uses Import Object Id"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileRequireSingleVersion
                            fieldName = "DncFile Require Single Version"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileSingleVersionKeep
                            fieldName = "DncFile Single Version Keep"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFilePrintCustomHeaderFirstPageOnly
                            fieldName = "DncFile Print Custom Header First Page Only"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFilePrintCustomHeaderText
                            fieldName = "DncFile Print Custom Header Text"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.EMailSubjectHeaderOpenDelimiter
                            fieldName = "E-Mail Subject Header Open Delimiter"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            ' The open and close delimiters are separate settings with defaults
                            ' "[" and "]". Changing one does not change the other.
                            defaultValue = "["
                        Case PropertyIdEnum.EMailSubjectHeaderCloseDelimiter
                            fieldName = "E-Mail Subject Header Close Delimiter"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = "]"
                        Case PropertyIdEnum.DncFilePrintIncludeCustomHeader
                            fieldName = "DncFile Print Include Custom Header"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFilePrintIncludeSearchCriteria
                            fieldName = "DncFile Print Include Search Criteria"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFilePrintSearchCriteriaFirstPageOnly
                            fieldName = "DncFile Print Search Criteria First Page Only"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsAllowDNCFiles
                            fieldName = "Packets Allow DNCFiles"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsAllowChildPackets
                            fieldName = "Packets Allow Child Packets"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsRequireSingleDocumentVersion
                            fieldName = "Packets Require Single Document Version"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsRequireSinglePacketVersion
                            fieldName = "Packets Require Single Packet Version"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsAllowUncontrolled
                            fieldName = "Packets Allow Uncontrolled Files"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsDisplayMode
                            fieldName = "Packets Display Mode"
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            ' -1 is the default here; it is stored as a plain number, not as an
                            ' enum member.
                            defaultValue = -1
                        Case PropertyIdEnum.PacketsDocumentSingleVersionKeep
                            fieldName = "Packets Document Single Version Keep"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsImportInterval
                            fieldName = "Packets Import Interval"
                            ' This interval is stored as cciDT_AutoInc with default 10 from
                            ' EMailRemoteServiceTimeoutMin. AutoImportMachineEventExcelInterval
                            ' uses the same default but cciDT_LongInt.
                            typeId = EDbDataTypeEnum.cciDT_AutoInc
                            defaultValue = EMailRemoteServiceTimeoutMin
                        Case PropertyIdEnum.PacketsImportTruncateExtension
                            fieldName = "Packets Import Truncates Extension"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsImportUseImportObjectId
                            fieldName = "Packets Import Uses Import Object Id"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsStartAutoVueAtStartup
                            fieldName = "Packets Start AutoVue At Startup"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketsUseAutoVue
                            fieldName = "Packets Use AutoVue"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileFilenames
                            fieldName = "DNC File Filenames"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.DncFileArchiveFilenames
                            fieldName = "DNC File Archive Filenames"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.DocumentFilenames
                            fieldName = "Document Filenames"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.DocumentArchiveFilenames
                            fieldName = "Document Archive Filenames"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.DocumentForceNamesToUpperCase
                            fieldName = "Document Force Names To Uppercase"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.PacketForceNamesToUpperCase
                            fieldName = "Packet Force Names To Uppercase"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.RRCVersionDownloadMode
                            ' Both RRC rows here are stored under names that begin with "CCL".
                            ' Their entry keys do not contain "RRC".
                            fieldName = "CCL Version Download Mode"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = RRCVersionDownloadModeEnum.LastAbsolute
                        Case PropertyIdEnum.RRCSendOnlyApproved
                            fieldName = "CCL Send Only Approved"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileRightsIntersect
                            fieldName = "DNC File Rights Intersect"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileEnableFileTransferLogging
                            fieldName = "DNC File Enable File Transfer Logging"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DocumentRightsIntersect
                            fieldName = "Document Rights Intersect"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DncFileAllowDeleteOrPurgeFromArchive
                            fieldName = "DncFile Allow Delete Or Purge From Archive"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.DocumentAllowDeleteOrPurgeFromArchive
                            fieldName = "Document Allow Delete Or Purge From Archive"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketRightsIntersect
                            fieldName = "Packet Rights Intersect"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.PacketAllowAssignToResourceCollection
                            fieldName = "Packet Allow Assign To Resource Collection"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            ' PacketAllowAssignToResourceCollection is one of the few Yes/No rows
                            ' whose default is True. A fresh entry reads True through ToBoolean.
                            defaultValue = True
                        Case PropertyIdEnum.BrandType
                            fieldName = "Brand Type"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ActivationIntervalTypeEnum.Undefined
                        Case PropertyIdEnum.BrandTimestampUTC
                            fieldName = "Brand Timestamp UTC"
                            typeId = EDbDataTypeEnum.cciDT_Date
                            ' FromBinary(0) is tick count zero with Kind Unspecified, the same as
                            ' DateTime.MinValue. ToDateTime returns the same value for a non-date,
                            ' so a default and an unreadable value look alike.
                            defaultValue = DateTime.FromBinary(0)
                        Case PropertyIdEnum.DatabaseCreatedUTC
                            fieldName = "Database Created UTC"
                            typeId = EDbDataTypeEnum.cciDT_Date
                            defaultValue = DateTime.FromBinary(0)
                        Case PropertyIdEnum.BrandHostDiskSerialNumberCurrent
                            fieldName = "Brand Host Disk Serial Number"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.BrandHostDiskSerialNumberOriginal
                            fieldName = "Brand Original Host Disk Serial Number"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.BrandLicenseValid
                            fieldName = "Brand License Valid"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.BrandLicenseId
                            fieldName = "Brand License Id"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = 0
                        Case PropertyIdEnum.BrandLicensedTimestampUTC
                            fieldName = "Brand License Date"
                            typeId = EDbDataTypeEnum.cciDT_Date
                            defaultValue = DateTime.FromBinary(0)
                        Case PropertyIdEnum.BrandLicenseValidationCode
                            fieldName = "Brand Validation Code"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.DatabaseCreatedValidationCode
                            fieldName = "Database Created Validation Code"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.BrandActivationKey
                            fieldName = "Brand Activation Key"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.BrandValue
                            fieldName = "Brand Value"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.IsCleanConversion
                            fieldName = "Is Clean Conversion"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.ActivationValidation
                            fieldName = "ActivationValidation"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = Nothing
                        Case PropertyIdEnum.DncFileSystemAfterDownloadRule
                            fieldName = "DNC File System After Download Rule"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            ' The default is value 0, the enum's first member. The enum's 1 and 2
                            ' match DncFileAfterDownloadRuleEnum, but 0 does not.
                            defaultValue = DncFileSystemAfterDownloadRuleEnum.cciSADR_EvaluateResourceCollectionAfterDownloadRule
                        Case PropertyIdEnum.SerialPortControlType
                            fieldName = "Serial Port Control Type"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = SerialPortControlTypeEnum.SaxCommStudio
                        Case PropertyIdEnum.DncFileImportManualRule
                            fieldName = "DNC File Import Manual Rule"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = SystemImportManualRuleEnum.ShowDialog
                        Case PropertyIdEnum.MachineEventMonitorStatusEnabled
                            fieldName = "Machine Event Monitor Status Enabled"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True
                        Case PropertyIdEnum.MachineEventMonitorStatusDataItemId
                            fieldName = "Machine Event Monitor Status Data Item Id"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            ' The default is MEvDataItems.EMEvDataItemStandard.Run, stored as
                            ' cciDT_LongInt. MachineEventMonitorStatusDataItemId reads it back
                            ' through ToInteger.
                            defaultValue = MEvDataItems.EMEvDataItemStandard.Run
                        Case PropertyIdEnum.EMailSendAuthenticationRequired
                            fieldName = "E-Mail Send Authentication Required"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.EMailSendAuthenticationUsesSPA
                            fieldName = "E-Mail Send Authentication Uses SPA"
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = False
                        Case PropertyIdEnum.EMailSendAuthenticationUserName
                            fieldName = "E-Mail Send Authentication User Name"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.EMailSendAuthenticationPassword
                            fieldName = "E-Mail Send Authentication Password"
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                        Case PropertyIdEnum.ReportFilterPreferredStartOfDayTimeStyle
                            ' This row holds the style choice, yet its field name omits "Style".
                            ' The row two cases down holds the time itself under "Report Filter
                            ' Start Time Of Day".
                            fieldName = "Report Filter Preferred Start Of Day Time"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterStartOfDayTimeStyleIdEnum.Standard
                        Case PropertyIdEnum.ReportFilterStartOfDayTime
                            fieldName = "Report Filter Start Time Of Day"
                            typeId = EDbDataTypeEnum.cciDT_Date
                            ' Tick zero has a time of day of 00:00:00, so a start of day that has
                            ' no stored value reads as midnight through
                            ' ReportFilterStartOfDayTime.
                            defaultValue = DateTime.FromBinary(0)
                        Case PropertyIdEnum.ReportFilterFirstDayOfWeek
                            fieldName = "Report Filter First Day Of Week"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterDayOfWeekIdEnum.Sunday
                        Case PropertyIdEnum.ReportFilterYearQuarterMonthPreferredStyle
                            fieldName = "Report Filter Year-Quarter-Month Preferred Style"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterYearQuarterMonthStyleIdEnum.Calendar
                        Case PropertyIdEnum.ReportFilterFiscalYearNumberRule
                            fieldName = "Report Filter Fiscal Year Number Rule"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterFiscalYearNumberRuleIdEnum.FirstMonth
                        Case PropertyIdEnum.ReportFilterFiscalYearPeriod
                            fieldName = "Report Filter Fiscal Year Period"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterFiscalYearPeriodIdEnum.JanuaryToDecember
                        Case PropertyIdEnum.ReportFilterFiscalYearStyle
                            fieldName = "Report Filter Fiscal Year Style"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterFiscalYearStyleIdEnum.StartWithNamedMonthFirstDayOfMonth
                        Case PropertyIdEnum.ReportFilterFiscalQuarterMonthLengths
                            fieldName = "Report Filter Fiscal Quarter Month Lengths"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterFiscalQuarterMonthLengthsIdEnum.Weeks_4_4_5
                        Case PropertyIdEnum.ReportFilterLongFiscal4thQuarterMonthLengths
                            fieldName = "Report Filter Long Fiscal 4th Quarter Month Lengths"
                            typeId = EDbDataTypeEnum.cciDT_LongInt
                            defaultValue = ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum.Weeks_4_5_5
                        ' The only Indexed definition in the catalogue. Each channel gets its own
                        ' entry, named from this field name plus the index, e.g. "Remote Request
                        ' Default Enabling 3".
                        Case PropertyIdEnum.RRCDefaultEnablingPropertyId
                            fieldName = "Remote Request Default Enabling"
                            entryType = EntryTypeEnum.Indexed
                            typeId = EDbDataTypeEnum.cciDT_YesNo
                            defaultValue = True

                        ' A member without its own case gets its enum name as field name, a string
                        ' type and an empty-string default. Renaming the member therefore renames
                        ' the stored setting.
                        Case Else
                            ' Enum.ToString gives the member name, for example "DbVersion". That
                            ' is also the key PropertyDefinitionCollection uses, so for rows
                            ' reached here the definition key and the entry key are the same text.
                            fieldName = CStr(propertyId.ToString)
                            typeId = EDbDataTypeEnum.cciDT_ReasonableString
                            defaultValue = ""
                    End Select
                    ' True is returned for every defined id other than CustomProperty, including
                    ' ids handled by Case Else. Create then decides whether the filled-in values
                    ' are usable.
                    Return True
                End If
            End Function

            ''' <summary>
            ''' Field initialisers run before the constructor body. A definition built through the
            ''' parameterless constructor would keep CustomProperty, Normal, "",
            ''' cciDT_ReasonableString, DBNull and False.
            ''' </summary>
            Private _propertyid As PropertyIdEnum = PropertyIdEnum.CustomProperty
            ''' <summary>
            ''' All setters are private and only the constructor uses them. A definition does not
            ''' change after Create returns it, so one instance can be shared by every entry that
            ''' points to it.
            ''' </summary>
            Public Property PropertyId As PropertyIdEnum
                Get
                    Return _propertyid
                End Get
                Private Set(ByVal value As PropertyIdEnum)
                    _propertyid = value
                End Set
            End Property

            Private _entryType As EntryTypeEnum = EntryTypeEnum.Normal
            Public Property EntryType As EntryTypeEnum
                Get
                    Return _entryType
                End Get
                Private Set(ByVal value As EntryTypeEnum)
                    _entryType = value
                End Set
            End Property

            Private _fieldName As String = ""
            Public Property FieldName As String
                Get
                    Return _fieldName
                End Get
                Private Set(ByVal value As String)
                    _fieldName = value
                End Set
            End Property

            Private _typeId As EDbDataTypeEnum = EDbDataTypeEnum.cciDT_ReasonableString
            Public Property TypeId As EDbDataTypeEnum
                Get
                    Return _typeId
                End Get
                Private Set(ByVal value As EDbDataTypeEnum)
                    ' An undefined data type is stored as cciDT_ReasonableString instead of
                    ' throwing.
                    If [Enum].IsDefined(GetType(EDbDataTypeEnum), value) Then
                        _typeId = value
                    Else
                        _typeId = EDbDataTypeEnum.cciDT_ReasonableString
                    End If
                End Set
            End Property

            Private _defaultValue As Object = System.DBNull.Value
            Public Property DefaultValue As Object
                Get
                    Return _defaultValue
                End Get
                Private Set(ByVal value As Object)
                    _defaultValue = value
                End Set
            End Property

            Private _alwaysFetch As Boolean = False
            Public Property AlwaysFetch As Boolean
                Get
                    Return _alwaysFetch
                End Get

                Private Set(ByVal value As Boolean)
                    _alwaysFetch = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Caches definitions under the PropertyIdEnum member name and builds missing ones from the
        ''' catalogue on first request.
        ''' </summary>
        Private Class PropertyDefinitionCollection
            Inherits Dictionary(Of String, PropertyDefinition)
            ''' <summary>
            ''' Keys use the default string comparer, which is case-sensitive. "DbVersion" and
            ''' "dbversion" would be two separate keys.
            ''' </summary>
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Returns Nothing for an undefined id or one whose definition cannot be built;
            ''' otherwise returns the cached or newly built definition.
            ''' </summary>
            Public Function GetItemByPropertyId(ByVal pid As PropertyIdEnum) As PropertyDefinition
                ' The IsDefined test runs first because ToString of an undefined value gives a
                ' digit string such as "500". Without this test, such a string would be tried as a
                ' key.
                If Not [Enum].IsDefined(GetType(PropertyIdEnum), pid) Then
                    Return Nothing
                Else
                    Dim definition As PropertyDefinition = Nothing
                    Dim erred As Boolean = False
                    Try
                        ' Dictionary.Item throws KeyNotFoundException on a missing key. The catch
                        ' treats that as a cache miss and builds the definition on demand.
                        definition = MyBase.Item(CStr(pid.ToString))
                    Catch ex As Exception
                        erred = True
                    End Try
                    If erred Then
                        ' The build runs outside the Try. An exception thrown while building a
                        ' definition is therefore not taken for a cache miss; it reaches the
                        ' caller.
                        definition = PropertyDefinition.CreateByPropertyId(pid)
                        ' A definition that cannot be built is not cached. Each later call for
                        ' that id tries again and returns Nothing again.
                        If definition IsNot Nothing Then
                            MyBase.Add(CStr(pid.ToString), definition)
                        End If
                    End If
                    ' After the first successful build, every call returns the same cached object.
                    ' Entries made later for this id all point to one definition.
                    Return definition
                End If
            End Function
        End Class

        ''' <summary>
        ''' One stored setting value tied to its definition, with typed read-back that falls back to
        ''' fixed values instead of throwing on a non-convertible value.
        ''' </summary>
        Private MustInherit Class PropertyEntry
            ''' <summary>
            ''' This parameterless constructor is private inside a MustInherit class. Derived
            ''' classes must call the Protected constructor and so always pass a definition.
            ''' </summary>
            Private Sub New()
            End Sub

            Protected Sub New(ByVal definition As PropertyDefinition)
                MyBase.New()
                ' The definition is not checked here. Both derived Create methods return Nothing
                ' for a Nothing definition before they reach this constructor.
                Me.Definition = definition
            End Sub

            Private _definition As PropertyDefinition = Nothing
            Public Property Definition As PropertyDefinition
                Get
                    Return _definition
                End Get
                Private Set(ByVal value As PropertyDefinition)
                    _definition = value
                End Set
            End Property

            ''' <summary>
            ''' _value starts as DBNull, so the first read of Value on a new entry takes the
            ''' definition's default.
            ''' </summary>
            Private _value As Object = System.DBNull.Value
            Public Property Value() As Object
                Get
                    ' A Nothing or DBNull value is replaced by the definition default and kept in
                    ' _value, so the fallback is taken once per entry. Because Create refuses a
                    ' null default, this getter never returns Nothing or DBNull.
                    If (_value Is Nothing) OrElse IsDBNull(_value) Then _value = Definition.DefaultValue
                    ' For example, a new entry for CheckQueueInterval has _value DBNull. The
                    ' getter replaces it with 5 and returns 5, and later reads return the stored 5
                    ' directly.
                    Return _value
                End Get
                Private Set(ByVal value As Object)
                    _value = value
                End Set
            End Property

            ''' <summary>
            ''' Each derived class gives the text that PropertyEntryCollection uses as the
            ''' dictionary key when it adds the entry.
            ''' </summary>
            Public MustOverride ReadOnly Property Name As String

            ''' <summary>
            ''' Never throws on a null reference, because Value always falls back to a non-null
            ''' default.
            ''' </summary>
            Public Overrides Function ToString() As String
                ' A Date value formats with the current culture and a Boolean gives "True" or
                ' "False". The same setting can therefore print differently on machines with
                ' different regional settings.
                Return Value.ToString
            End Function

            ''' <summary>
            ''' IsDate accepts a Date or a string that converts to one. Anything else gives tick
            ''' count zero.
            ''' </summary>
            Public Function ToDateTime() As DateTime
                If IsDate(Value) Then
                    ' For a string value, IsDate and CDate both parse with the current culture.
                    ' The same text can give a different date, or none, under other regional
                    ' settings.
                    Return CDate(Value)
                Else
                    Return DateTime.FromBinary(0)
                End If
            End Function

            ''' <summary>
            ''' CInt rounds halves to even, e.g. 2.5 gives 2 and 3.5 gives 4. A numeric value
            ''' outside the Int32 range raises OverflowException.
            ''' </summary>
            Public Function ToInteger() As Integer
                If IsNumeric(Value) Then
                    ' A numeric string such as "42" passes IsNumeric and converts to 42. Text such
                    ' as "abc", or the "" default of a string row, reads as 0.
                    Return CInt(Value)
                Else
                    Return 0
                End If
            End Function

            ''' <summary>
            ''' A non-numeric value, including an empty string, reads as 0.0.
            ''' </summary>
            Public Function ToDouble() As Double
                If IsNumeric(Value) Then
                    ' No rounding happens here, so "2.5" reads as 2.5, whereas ToInteger gives 2
                    ' for the same value.
                    Return CDbl(Value)
                Else
                    Return 0.0#
                End If
            End Function

            ''' <summary>
            ''' Only an actual Boolean counts. The string "True" or the number 1 both read as False.
            ''' </summary>
            Public Function ToBoolean() As Boolean
                If TypeOf Value Is Boolean Then
                    ' With the catalogue default True held as a Boolean, this returns True. The
                    ' check is on the runtime type of Value, not on the row's cciDT_YesNo type.
                    Return CBool(Value)
                Else
                    Return False
                End If
            End Function


        End Class

        Private Class PropertyEntryNormal
            Inherits PropertyEntry
            ''' <summary>
            ''' The constructor is private, so Create is the only way to build an entry. That keeps
            ''' the Normal-only check in one place.
            ''' </summary>
            Private Sub New(ByVal definition As PropertyDefinition)
                MyBase.New(definition)
            End Sub

            Public Overrides ReadOnly Property Name As String
                Get
                    ' This returns FieldName, the same text GetNormalEntry looks up. An entry
                    ' added under Name is therefore found again by that lookup.
                    Return Definition.FieldName
                End Get
            End Property

            ''' <summary>
            ''' Returns Nothing for a missing definition or an Indexed one, so a Normal entry never
            ''' wraps an indexed definition.
            ''' </summary>
            Public Shared Function Create(ByVal definition As PropertyDefinition) As PropertyEntryNormal
                If definition Is Nothing Then
                    Return Nothing
                ElseIf (definition.EntryType = PropertyDefinition.EntryTypeEnum.Normal) Then
                    Return New PropertyEntryNormal(definition)
                Else
                    Return Nothing
                End If
            End Function
        End Class

        Private Class PropertyEntryIndexed
            Inherits PropertyEntry
            Private Sub New(ByVal definition As PropertyDefinition, ByVal indexValue As Integer)
                MyBase.New(definition)
                ' IndexValue is set once, here, through its private setter. Name is built from it
                ' on every read and is not stored.
                Me.IndexValue = indexValue
            End Sub

            ''' <summary>
            ''' Returns Nothing for a missing definition or a Normal one. The index is not
            ''' range-checked.
            ''' </summary>
            Public Shared Function Create(ByVal definition As PropertyDefinition, ByVal index As Integer) As PropertyEntryIndexed
                If definition Is Nothing Then
                    Return Nothing
                ElseIf (definition.EntryType = PropertyDefinition.EntryTypeEnum.Indexed) Then
                    ' The index is passed as given. Index -1 builds an entry named with "-1", and
                    ' each distinct index produces its own entry.
                    Return New PropertyEntryIndexed(definition, index)
                Else
                    Return Nothing
                End If
            End Function

            ''' <summary>
            ''' Format is field name, a space, then the index, e.g. "Remote Request Default Enabling
            ''' 3", or "... -1" for a negative index.
            ''' </summary>
            Public Shared Function IndexedEntryName(ByVal definition As PropertyDefinition, ByVal index As Integer) As String
                If definition Is Nothing Then
                    Return Nothing
                Else
                    Return String.Format("{0} {1}", definition.FieldName, index)
                End If
            End Function

            Public Overrides ReadOnly Property Name As String
                Get
                    ' Name is recomputed on each read from the definition's FieldName and
                    ' IndexValue. Both are fixed after construction, so the key does not change.
                    Return IndexedEntryName(Definition, IndexValue)
                End Get
            End Property

            Private _indexValue As Integer = 0
            Public Property IndexValue() As Integer
                Get
                    Return _indexValue
                End Get

                Private Set(ByVal value As Integer)
                    _indexValue = value
                End Set
            End Property
        End Class


        ''' <summary>
        ''' One dictionary holds both kinds of entry. Normal entries are keyed by field name;
        ''' indexed entries by field name plus index.
        ''' </summary>
        Private Class PropertyEntryCollection
            Inherits Dictionary(Of String, PropertyEntry)
            ''' <summary>
            ''' The parameterless constructor is private. Outside code must use Create, which
            ''' requires a definition collection.
            ''' </summary>
            Private Sub New()
                MyBase.New()
            End Sub


            Private Sub New(ByVal propertyDefinitions As PropertyDefinitionCollection)
                MyBase.New()
                ' The collection holds a reference to the caller's definition cache, not a copy.
                ' Definitions built through entry lookups become part of that shared cache.
                Me.PropertyDefinitions = propertyDefinitions
            End Sub

            ''' <summary>
            ''' Returns Nothing when no definition collection is given, so every collection built
            ''' here has definitions to look up.
            ''' </summary>
            Public Shared Function Create(ByVal propertyDefinitions As PropertyDefinitionCollection) As PropertyEntryCollection
                If propertyDefinitions Is Nothing Then
                    Return Nothing
                Else
                    Return New PropertyEntryCollection(propertyDefinitions)
                End If
            End Function

            Private _propertyDefinitions As PropertyDefinitionCollection = Nothing
            Public Property PropertyDefinitions As PropertyDefinitionCollection
                Get
                    Return _propertyDefinitions
                End Get

                Private Set(ByVal value As PropertyDefinitionCollection)
                    _propertyDefinitions = value
                End Set
            End Property

            ''' <summary>
            ''' Returns Nothing when the definition cannot be built or is not Indexed. Otherwise
            ''' returns the cached entry for this index or creates and caches one.
            ''' </summary>
            Public Function GetIndexedEntry(ByVal propertyId As PropertyIdEnum, ByVal index As Integer) As PropertyEntryIndexed
                ' Asking for an entry may build and cache the definition first. This is the usual
                ' way definitions enter the cache.
                Dim definition As PropertyDefinition = PropertyDefinitions.GetItemByPropertyId(propertyId)
                If definition Is Nothing Then
                    Return Nothing
                ElseIf Not (definition.EntryType = PropertyDefinition.EntryTypeEnum.Indexed) Then
                    Return Nothing
                Else
                    Dim erred As Boolean = False
                    Dim entry As PropertyEntryIndexed = Nothing
                    Try
                        ' The lookup key must equal the key used by Add below. Both come from
                        ' IndexedEntryName, so change the name format in one place only.
                        Dim rawEntry As PropertyEntry = MyBase.Item(PropertyEntryIndexed.IndexedEntryName(definition, index))
                        ' Item throws on a missing key instead of returning Nothing, and Add below
                        ' never stores Nothing. This branch is taken only if a Nothing was stored
                        ' through the inherited public Dictionary members.
                        If rawEntry Is Nothing Then
                            erred = True
                        Else
                            ' An entry of the other kind stored under the same key gives Nothing
                            ' here. It is not replaced, because erred stays False.
                            entry = TryCast(rawEntry, PropertyEntryIndexed)
                        End If
                    Catch ex As Exception
                        erred = True
                    End Try
                    If erred Then
                        ' Reached only after a miss, so Add does not hit a duplicate key for this
                        ' name.
                        entry = PropertyEntryIndexed.Create(definition, index)
                        If entry IsNot Nothing Then
                            ' For example, the first call with index 3 misses on "Remote Request
                            ' Default Enabling 3", creates the entry and adds it under that name.
                            ' The next call with 3 finds it through Item.
                            MyBase.Add(entry.Name, entry)
                        End If
                    End If

                    ' Nothing is returned when an entry of the other kind already sits under this
                    ' key. In every other case it is the one shared entry for this definition and
                    ' index.
                    Return entry
                End If
            End Function

            ''' <summary>
            ''' Same lookup-or-create pattern as GetIndexedEntry, but for settings with a single
            ''' value.
            ''' </summary>
            Public Function GetNormalEntry(ByVal propertyId As PropertyIdEnum) As PropertyEntryNormal
                Dim definition As PropertyDefinition = PropertyDefinitions.GetItemByPropertyId(propertyId)
                If definition Is Nothing Then
                    Return Nothing
                ElseIf (definition.EntryType <> PropertyDefinition.EntryTypeEnum.Normal) Then
                    Return Nothing
                Else
                    Dim erred As Boolean = False
                    Dim entry As PropertyEntryNormal = Nothing
                    Try
                        ' Normal entries are keyed by FieldName, not by the enum name that keys
                        ' the definition cache. Two definitions sharing a field name would share
                        ' one entry.
                        Dim rawEntry As PropertyEntry = MyBase.Item(definition.FieldName)
                        If rawEntry Is Nothing Then
                            erred = True
                        Else
                            ' A same-named indexed entry gives Nothing here, and because erred
                            ' stays False it is neither replaced nor duplicated.
                            entry = TryCast(rawEntry, PropertyEntryNormal)
                        End If
                    Catch ex As Exception
                        erred = True
                    End Try

                    If erred Then
                        ' On the first request for, say, ReportFilterFirstDayOfWeek, the lookup
                        ' misses on "Report Filter First Day Of Week". The entry is built and
                        ' added, and later requests return that same object.
                        entry = PropertyEntryNormal.Create(definition)
                        If entry IsNot Nothing Then
                            MyBase.Add(entry.Name, entry)
                        End If
                    End If

                    Return entry
                End If
            End Function

        End Class

        ''' <summary>
        ''' Private; instances come only from Create.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call returns a new instance with empty caches. Two configurations made this way
        ''' share no definitions or entries.
        ''' </summary>
        Public Shared Function Create() As Configuration
            Return New Configuration
        End Function

        Private _propertyDefinitions As PropertyDefinitionCollection = Nothing
        ''' <summary>
        ''' Created on first access and kept for the life of this Configuration.
        ''' </summary>
        Private ReadOnly Property PropertyDefinitions As PropertyDefinitionCollection
            Get
                If _propertyDefinitions Is Nothing Then
                    _propertyDefinitions = New PropertyDefinitionCollection
                End If
                Return _propertyDefinitions
            End Get

        End Property

        Private _propertyEntries As PropertyEntryCollection = Nothing

        ''' <summary>
        ''' Built over the same definition collection this instance holds, so definitions and
        ''' entries are resolved from one cache.
        ''' </summary>
        Private ReadOnly Property PropertyEntries As PropertyEntryCollection
            Get
                If _propertyEntries Is Nothing Then
                    ' Create returns Nothing only for a Nothing argument, and PropertyDefinitions
                    ' always gives an object. _propertyEntries is therefore set on the first read,
                    ' and the same collection is returned after that.
                    _propertyEntries = PropertyEntryCollection.Create(PropertyDefinitions)
                End If

                Return _propertyEntries
            End Get

        End Property

        Private Function IndexedProperty(ByVal propertyId As PropertyIdEnum, ByVal index As Integer) As PropertyEntry
            ' The PropertyEntryIndexed that GetIndexedEntry returns widens to PropertyEntry.
            ' Callers get only the base conversions.
            Return PropertyEntries.GetIndexedEntry(propertyId, index)
        End Function

        ''' <summary>
        ''' Default property, so config(n) reads channel n. Any Integer index is accepted, negatives
        ''' included, and each new index creates and caches its own entry. When no entry can be had
        ''' the answer is True, which is the catalogue default for this setting.
        ''' </summary>
        Default Public ReadOnly Property RrcDefaultEnabling(ByVal index As Integer) As Boolean
            Get
                ' For example, config(3) on a new instance builds "Remote Request Default Enabling
                ' 3", whose Value falls back to True, so the result is True.
                Dim entry As PropertyEntry = IndexedProperty(PropertyIdEnum.RRCDefaultEnablingPropertyId, index)
                If entry Is Nothing Then
                    ' Nothing here means the definition could not be built or is not Indexed.
                    Return True
                Else
                    ' ToBoolean gives False for any value that is not a real Boolean, so a
                    ' non-Boolean value here reads as disabled and not as the True default.
                    Return entry.ToBoolean
                End If
            End Get
        End Property

        Private Function NormalProperty(ByVal propertyId As PropertyIdEnum) As PropertyEntry
            ' The result is Nothing when the id's definition cannot be built or is Indexed. Each
            ' property below calls a conversion on it directly.
            Return PropertyEntries.GetNormalEntry(propertyId)
        End Function

        ''' <summary>
        ''' The report filter settings read by the chart time spans (modTimeSpanRelativeLimit).
        ''' </summary>
        Public ReadOnly Property ReportFilterStartOfDayTime As Date
            Get
                ' The full DateTime is returned, date part included. With the default of tick
                ' zero, the time of day is 00:00:00.
                Return NormalProperty(PropertyIdEnum.ReportFilterStartOfDayTime).ToDateTime
            End Get
        End Property

        Public ReadOnly Property ReportFilterFirstDayOfWeek As ReportFilterDayOfWeekIdEnum
            Get
                ' CType does not check the range, so a stored 9 comes back as the undefined value
                ' 9. A non-numeric value reads as 0, which is Sunday.
                Return CType(NormalProperty(PropertyIdEnum.ReportFilterFirstDayOfWeek).ToInteger, ReportFilterDayOfWeekIdEnum)
            End Get
        End Property

        ''' <summary>
        ''' Not stored: the day before the first day of the week, e.g. Sunday gives Saturday.
        ''' </summary>
        Public ReadOnly Property ReportFilterLastDayOfWeek As ReportFilterDayOfWeekIdEnum
            Get
                ' For Monday, (1 + 6) Mod 7 = 0 gives Sunday. VB Mod keeps the sign of the
                ' dividend, so an out-of-range first day of -8 gives -2, which is not a member.
                Return CType((ReportFilterFirstDayOfWeek + 6) Mod 7, ReportFilterDayOfWeekIdEnum)
            End Get
        End Property

        ''' <summary>
        ''' Value n is the period starting in month n + 1.
        ''' </summary>
        Public ReadOnly Property ReportFilterFiscalYearPeriod As Integer
            Get
                ' The value is returned as an Integer, not as ReportFilterFiscalYearPeriodIdEnum.
                ' A stored 3 means AprilToMarch, and a stored 12 comes back as 12 without a check.
                Return NormalProperty(PropertyIdEnum.ReportFilterFiscalYearPeriod).ToInteger
            End Get
        End Property

        Public ReadOnly Property ReportFilterFiscalYearStyle As ReportFilterFiscalYearStyleIdEnum
            Get
                ' The default 0 is StartWithNamedMonthFirstDayOfMonth, the only style that does
                ' not use the week-length settings.
                Return CType(NormalProperty(PropertyIdEnum.ReportFilterFiscalYearStyle).ToInteger, ReportFilterFiscalYearStyleIdEnum)
            End Get
        End Property

        Public ReadOnly Property ReportFilterFiscalQuarterMonthLengths As ReportFilterFiscalQuarterMonthLengthsIdEnum
            Get
                ' The default 0 is Weeks_4_4_5. Like the other CType conversions here, any stored
                ' number is returned without a range check.
                Return CType(NormalProperty(PropertyIdEnum.ReportFilterFiscalQuarterMonthLengths).ToInteger, ReportFilterFiscalQuarterMonthLengthsIdEnum)
            End Get
        End Property

        Public ReadOnly Property ReportFilterLongFiscal4thQuarterMonthLengths As ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum
            Get
                ' The default 0 is Weeks_4_5_5. This setting is read separately from
                ' ReportFilterFiscalQuarterMonthLengths.
                Return CType(NormalProperty(PropertyIdEnum.ReportFilterLongFiscal4thQuarterMonthLengths).ToInteger, ReportFilterLongFiscal4thQuarterMonthLengthsIdEnum)
            End Get
        End Property

        ''' <summary>
        ''' The data item number the utilization chart uses when the filter names none.
        ''' </summary>
        Public ReadOnly Property MachineEventMonitorStatusDataItemId As Integer
            Get
                ' A non-numeric stored value reads as 0. That number does not mean "no data item"
                ' as far as this class shows.
                Return NormalProperty(PropertyIdEnum.MachineEventMonitorStatusDataItemId).ToInteger
            End Get
        End Property

    End Class

#End Region

End Namespace
