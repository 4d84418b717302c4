' Loads chart command settings from an XML file into a ChartParameters instance and answers
' questions about them for the charting code. Parse opens the file through OpenCommandFile and
' checks the root element name. Deserialize then reads the attributes (chart type, provider,
' format and client details), rejects an incompatible format version, and reads the
' connection-string and filter elements, handing the filter to ParseFilter. Validity is computed
' lazily by IsValid and cached until a connection string changes. The remaining properties derive
' window titles, series chart types, update rules and time-span text from ChartType, Filter and
' optional effective start and end overrides, and the instance also serves as its own
' DbConfiguration.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Xml.Linq

Public Class ChartParameters
    Inherits DbConfiguration

#Region "Member Declarations"
    ''' <summary>
    ''' Compared case-insensitively with the document's root element name in Parse; any other root
    ''' makes Parse return Nothing.
    ''' </summary>
    Private Const m_strcRootElement As String = "ZenvoRioChart"

    ''' <summary>
    ''' Names of the child elements and attributes that Deserialize and ParseFilter match; those
    ''' matches compare XName values, so unlike the root-name check they are exact and
    ''' case-sensitive.
    ''' </summary>
    Private Const m_strcPrimaryConnectionString As String = "PrimaryConnectionString"
    Private Const m_strcHistoryConnectionString As String = "HistoryConnectionString"
    Private Const m_strcChartTypeString As String = "ChartType"
    Private Const m_strcFilterString As String = "Filter"
    Private Const m_strcUseFilterString As String = "Use"
    Private Const m_strReportFilterString As String = "Report3Filter"
    Private Const m_strcDbProviderIdString As String = "DbProviderId"
    Private Const m_strcFormatVersionString As String = "FormatVersion"

    ''' <summary>
    ''' The only chart format version Deserialize accepts. A file whose FormatVersion attribute is
    ''' non-empty and differs from this value, ignoring case, is rejected with a message, while a
    ''' file without the attribute is not checked.
    ''' </summary>
    Private Const m_strcFormatVersionValue As String = "7.3.266"
    Private Const m_strcClientNameString As String = "ClientName"
    Private Const m_strcClientVersionString As String = "ClientVersion"

    Private m_strPrimaryConnectionString As String = ""
    Private m_strHistoryConnectionString As String = ""
    ''' <summary>
    ''' Validated says whether m_blnIsValid holds a current result. Only the two connection-string
    ''' setters clear it, so a change to ChartType or DbProviderId made after IsValid has been read
    ''' is not reflected until a connection string is set again.
    ''' </summary>
    Private m_blnValidated As Boolean = False
    Private m_blnIsValid As Boolean = False
    Private m_enmChartType As EChartType = EChartType.Undefined
    Private m_blnUseFilter As Boolean = False
    Private m_Filter As ChartFilter = Nothing
    Private m_enmDbProviderId As EDbProviderId = EDbProviderId.Undefined

    ''' <summary>
    ''' Explicit overrides of the filter's span; each Has flag records that its date was set,
    ''' because Date has no null value.
    ''' </summary>
    Private m_dtmEffectiveStartDate As Date
    Private m_blnHasEffectiveStartDate As Boolean
    Private m_dtmEffectiveEndDate As Date
    Private m_blnHasEffectiveEndDate As Boolean
    Private m_strFormatVersion As String = ""
    Private m_strClientName As String = ""
    Private m_strClientVersion As String = ""
    ''' <summary>
    ''' Fixed by the EffectiveDateCalculationTime setter; until then the getter uses the current
    ''' time on every read.
    ''' </summary>
    Private m_dtmEffectiveDateCalculationTime As Date
    Private m_blnInitializedEffectiveDateCalculationTime As Boolean
#End Region 'Member Declarations

#Region "Deserialization"
    ''' <summary>
    ''' Returns Nothing if the file cannot be loaded, the root element is not ZenvoRioChart,
    ''' or the content fails to deserialize or validate; callers must check for Nothing.
    ''' </summary>
    Public Shared Function Parse(strFileName As String) As ChartParameters
        Dim rCP As ChartParameters
        Dim rXdoc As XDocument

        rCP = New ChartParameters
        rXdoc = OpenCommandFile(strFileName)
        If rXdoc Is Nothing Then
            Return Nothing
        ElseIf rXdoc.Root.Name.ToString.Equals(ChartParameters.m_strcRootElement, StringComparison.InvariantCultureIgnoreCase) Then
            If ChartParameters.Deserialize(rCP, rXdoc.Root) Then
                Return rCP
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills p from the root in two passes: first all attributes, so the version check sees the
    ''' final FormatVersion wherever it sits among them, then all child elements. Returns p.IsValid,
    ''' or False on null input, an incompatible version or a failed filter.
    ''' </summary>
    Private Shared Function Deserialize(p As ChartParameters, root As XElement) As Boolean
        Dim a As XAttribute
        Dim rE As Exception
        Dim rX As Exception
        Dim z As XElement
        Dim sb As StringBuilder

        If p Is Nothing OrElse root Is Nothing Then
            Return False
        End If

        For Each a In root.Attributes
            Select Case a.Name
                Case ChartParameters.m_strcChartTypeString
                    Try
                        ' Enum.Parse accepts a member name or a number, so a value such as "99"
                        ' parses without error into an undefined value, which IsValid later
                        ' rejects. Text that parses as neither falls back to Undefined, which
                        ' IsValid also rejects.
                        p.ChartType = CType([Enum].Parse(GetType(ChartParameters.EChartType), a.Value), ChartParameters.EChartType)
                    Catch rE
                        p.ChartType = ChartParameters.EChartType.Undefined
                    End Try

                Case ChartParameters.m_strcDbProviderIdString
                    Try
                        ' Same fallback as ChartType: unparsable text becomes Undefined, which
                        ' makes IsValid false.
                        p.DbProviderId = CType([Enum].Parse(GetType(DbConfiguration.EDbProviderId), a.Value), DbConfiguration.EDbProviderId)
                    Catch rX
                        p.DbProviderId = DbConfiguration.EDbProviderId.Undefined
                    End Try

                Case ChartParameters.m_strcFormatVersionString
                    p.FormatVersion = a.Value

                Case ChartParameters.m_strcClientNameString
                    p.ClientName = a.Value

                Case ChartParameters.m_strcClientVersionString
                    p.ClientVersion = a.Value
            End Select
        Next a

        ' Example: a FormatVersion of "7.3.266" or "" passes. "7.3.265" shows a message naming
        ' this application, the client and both versions, and the load fails.
        If p.FormatVersion.Length > 0 AndAlso _
            Not ChartParameters.m_strcFormatVersionValue.Equals(p.FormatVersion, StringComparison.InvariantCultureIgnoreCase) Then

            sb = New StringBuilder
            sb.AppendFormat("{0} version {1} is not compatible with {2} version {3}. " & vbCrLf & vbCrLf & _
                            "{2} specified chart format version {4}, but {0} requires chart format version {5}." & vbCrLf & vbCrLf & _
                            "Please upgrade or replace {0} with the version that you received with the {2} version {3} installation set", _
                              My.Application.Info.Title, _
                              My.Application.Info.Version, _
                              p.ClientName, _
                              p.ClientVersion, _
                              p.FormatVersion, _
                              ChartParameters.m_strcFormatVersionValue _
                              )

            MsgBox(sb.ToString)
            Return False
        End If

        ' Element order matters here. ParseFilter hands p.PrimaryConnectionString to
        ' ChartFilter.FromXmlElement and returns p.IsValid, so a Filter element placed before
        ' either connection-string element gets an empty string, fails validation and makes the
        ' whole parse fail.
        For Each z In root.Elements
            Select Case z.Name
                Case ChartParameters.m_strcPrimaryConnectionString
                    p.PrimaryConnectionString = z.Value

                Case ChartParameters.m_strcHistoryConnectionString
                    p.HistoryConnectionString = z.Value

                Case ChartParameters.m_strcFilterString
                    Utility.Parameters = p
                    If Not ChartParameters.ParseFilter(p, z) Then
                        Return False
                    End If
            End Select
        Next z

        ' Reached when there is no Filter element, when Use is false, or when no filter was
        ' produced. The default gives properties such as IsUpdateable and EffectiveStartDate,
        ' which read Filter directly, an object to read.
        If p.Filter Is Nothing Then
            p.Filter = ChartFilter.CreateEmpty
        End If

        ' Even with every element present, a blank HistoryConnectionString or an Undefined
        ' ChartType still yields False here.
        Return p.IsValid
    End Function

    ''' <summary>
    ''' Reads the Use attribute of the Filter element. Only when it is true is a Report3Filter child
    ''' turned into a ChartFilter; with several such children the last one wins, and other children
    ''' are ignored.
    ''' </summary>
    Private Shared Function ParseFilter(p As ChartParameters, eThis As XElement) As Boolean
        Dim z As XElement

        If p Is Nothing OrElse eThis Is Nothing Then
            Return False
        End If

        p.UseFilter = Utility.GetAttributeBoolean(eThis, ChartParameters.m_strcUseFilterString)

        If p.UseFilter Then
            For Each z In eThis.Elements
                Select Case z.Name
                    Case ChartParameters.m_strReportFilterString
                        p.Filter = ChartFilter.FromXmlElement(p.PrimaryConnectionString, z)
                End Select
            Next z
        End If

        ' Returning IsValid here rather than True is what makes a Filter element placed ahead of
        ' the connection strings fail.
        Return p.IsValid
    End Function

    ''' <summary>
    ''' Returns the loaded document, or Nothing when the name is empty (silently) or when loading
    ''' fails (after showing and logging the error). An XmlException reports its SourceUri, and any
    ''' other exception reports the name as given.
    ''' </summary>
    Private Shared Function OpenCommandFile(strName As String) As XDocument
        Dim strError As String = ""
        Dim blnHasError As Boolean = False
        Dim rDoc As XDocument = Nothing

        If strName.Length > 0 Then
            Try
                rDoc = XDocument.Load(strName)

            Catch rX As Xml.XmlException
                blnHasError = True
                strError = "Cannot load command file: " & rX.SourceUri.ToString & _
                           vbCrLf & vbCrLf & _
                           rX.Message & _
                           vbCrLf

            Catch rE As Exception
                blnHasError = True
                strError = "Cannot load command file: " & strName & _
                           vbCrLf & vbCrLf & _
                           rE.Message & _
                           vbCrLf
            End Try

            If blnHasError Then
                MsgBox(strError)
                modLog.TryToLogCommandFileError(strName, strError)
            End If
        End If

        Return rDoc
    End Function
#End Region 'Deserialization

#Region "Properties"
    ''' <summary>
    ''' The setter clears Validated so the next IsValid read recomputes; HistoryConnectionString
    ''' below does the same.
    ''' </summary>
    Private Property PrimaryConnectionString As String
        Get
            Return m_strPrimaryConnectionString
        End Get
        Set(value As String)
            m_strPrimaryConnectionString = value
            Validated = False
        End Set
    End Property

    Private Property HistoryConnectionString As String
        Get
            Return m_strHistoryConnectionString
        End Get
        Set(value As String)
            m_strHistoryConnectionString = value
            Validated = False
        End Set
    End Property

    Public Property ChartType As EChartType
        Get
            Return m_enmChartType
        End Get
        Private Set(value As EChartType)
            m_enmChartType = value
        End Set
    End Property

    Private Property Validated As Boolean
        Get
            Return m_blnValidated
        End Get
        Set(value As Boolean)
            m_blnValidated = value
        End Set
    End Property

    ''' <summary>
    ''' Checks in order that DbProviderId is a defined member other than Undefined, that both
    ''' connection strings are non-blank after trimming, and that ChartType is a defined member
    ''' other than Undefined; the first failing check decides. Example: a provider set and both
    ''' strings present, but ChartType parsed from "99", fails IsDefined and gives False. The result
    ''' is stored and reused until Validated is cleared.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If Not Validated Then
                If DbProviderId = EDbProviderId.Undefined Then
                    m_blnIsValid = False
                Else
                    m_blnIsValid = [Enum].IsDefined(GetType(EDbProviderId), DbProviderId)
                End If

                If m_blnIsValid Then
                    m_blnIsValid = PrimaryConnectionString.Trim.Length > 0
                End If

                If m_blnIsValid Then
                    m_blnIsValid = HistoryConnectionString.Trim.Length > 0
                End If

                If m_blnIsValid Then
                    If [Enum].IsDefined(GetType(EChartType), ChartType) Then
                        If ChartType = EChartType.Undefined Then
                            m_blnIsValid = False
                        Else
                            m_blnIsValid = True
                        End If
                    Else
                        m_blnIsValid = False
                    End If
                End If

                Validated = True
            End If

            Return m_blnIsValid
        End Get
    End Property

    ''' <summary>
    ''' Set only from the Filter element's Use attribute, and stays False when the file has no
    ''' Filter element.
    ''' </summary>
    Public Property UseFilter As Boolean
        Get
            Return m_blnUseFilter
        End Get
        Private Set(value As Boolean)
            m_blnUseFilter = value
        End Set
    End Property

    Public Property Filter As ChartFilter
        Get
            Return m_Filter
        End Get
        Private Set(value As ChartFilter)
            m_Filter = value
        End Set
    End Property

    Public Property DbProviderId As EDbProviderId
        Get
            Return m_enmDbProviderId
        End Get
        Set(value As EDbProviderId)
            m_enmDbProviderId = value
        End Set
    End Property

    ''' <summary>
    ''' The three text setters trim their input, so " 7.3.266 " still matches the required version.
    ''' </summary>
    Public Property FormatVersion As String
        Get
            Return m_strFormatVersion
        End Get
        Set(value As String)
            m_strFormatVersion = value.Trim
        End Set
    End Property

    Public Property ClientName As String
        Get
            Return m_strClientName
        End Get
        Set(value As String)
            m_strClientName = value.Trim
        End Set
    End Property

    Public Property ClientVersion As String
        Get
            Return m_strClientVersion
        End Get
        Set(value As String)
            m_strClientVersion = value.Trim
        End Set
    End Property

#Region "Utility Properties"
    ''' <summary>
    ''' Chart types without a named title, including Undefined, fall to Case Else, where CStr gives
    ''' the enum's numeric value, e.g. "SuiteCharts Undefined Chart Type 0".
    ''' </summary>
    Public ReadOnly Property WindowTitle As String
        Get
            Select Case ChartType
                Case EChartType.Machine1DaySummary
                    Return "SuiteCharts 1-Day Summary Report"

                Case EChartType.Machine1DayDetails
                    Return "SuiteCharts 1-Day Details Report"

                Case EChartType.Machine7Day
                    Return "SuiteCharts 7-Day Report"

                Case EChartType.MachineUtilization
                    Return "SuiteCharts Utilization Report"

                Case EChartType.DncFileDownload
                    Return "SuiteCharts DNC File Download Report"

                Case EChartType.DncFileUpload
                    Return "SuiteCharts DNC File Upload Report"

                Case EChartType.DncFileTransfer
                    Return "SuiteCharts DNC File Transfer Report"

                Case Else
                    Return "SuiteCharts Undefined Chart Type " & CStr(ChartType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Utilization uses 100% stacking and every other named type uses plain stacked bars, so
    ''' StackedColumn is returned only for Undefined or undefined values.
    ''' </summary>
    Public ReadOnly Property PreferredSeriesChartType() As SeriesChartType
        Get
            Select Case ChartType
                Case EChartType.MachineUtilization
                    ' Set all of the charts to a stacked bar (100%) type
                    Return SeriesChartType.StackedBar100

                Case EChartType.Machine7Day, _
                     EChartType.DncFileDownload, _
                     EChartType.DncFileUpload, _
                     EChartType.DncFileTransfer, _
                     EChartType.Machine1DaySummary, _
                     EChartType.Machine1DayDetails

                    ' Set all of these charts to a stacked bar (regular, left to right)
                    Return SeriesChartType.StackedBar

                Case Else
                    Return SeriesChartType.StackedColumn
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Utilization accepts only the two 100% stacked types, every other named type accepts
    ''' StackedBar and StackedColumn, and Undefined also accepts Pie. Anything else leaves
    ''' blnIsValid at its default of False. For each chart type the value of
    ''' PreferredSeriesChartType is accepted here.
    ''' </summary>
    Public Function IsValidSeriesChartType(enmCT As SeriesChartType) As Boolean
        Dim blnIsValid As Boolean

        Select Case ChartType
            Case EChartType.Machine7Day, _
                 EChartType.DncFileDownload, _
                 EChartType.Machine1DaySummary, _
                 EChartType.Machine1DayDetails

                Select Case enmCT
                    Case SeriesChartType.StackedBar, _
                         SeriesChartType.StackedColumn
                        blnIsValid = True
                    Case Else

                End Select

            Case EChartType.DncFileTransfer, _
                 EChartType.DncFileUpload
                Select Case enmCT
                    Case SeriesChartType.StackedBar, _
                         SeriesChartType.StackedColumn
                        blnIsValid = True
                    Case Else

                End Select

            Case EChartType.MachineUtilization
                Select Case enmCT
                    Case SeriesChartType.StackedBar100, _
                         SeriesChartType.StackedColumn100
                        blnIsValid = True
                    Case Else

                End Select

            Case Else
                Select Case enmCT
                    Case SeriesChartType.StackedBar, _
                         SeriesChartType.StackedColumn, _
                         SeriesChartType.Pie
                        blnIsValid = True
                    Case Else

                End Select

        End Select

        IsValidSeriesChartType = blnIsValid
    End Function

    ''' <summary>
    ''' Without an enabled end date, the result is False only when EffectiveEndDate is set (not the
    ''' empty Date #12:00:00 AM#) and falls at or before today's midnight. For example, an end of
    ''' yesterday 18:00 gives False and today 09:00 gives True. With an enabled end date, the
    ''' filter's end must be after now and EffectiveEndDate after today's midnight.
    ''' </summary>
    Public ReadOnly Property IsUpdateable() As Boolean
        Get
            If Not Filter.EnabledTimeSpanEndDate Then
                ' If the end date and time of the time span is not specified,
                ' then the end date is determined by the current date/time

                If EffectiveEndDate <> #12:00:00 AM# AndAlso EffectiveEndDate <= Now.Date Then
                    ' The end date is at or before the start of today
                    Return False
                End If

                ' End date is today (or later today, if a counter is still running)
                Return True

            ElseIf Filter.TimeSpanEndDateAndTime > DateTime.Now AndAlso _
                    EffectiveEndDate > Now.Date Then
                ' The specified end date and time is still in the future AND
                ' The end date is after calculation day

                Return True

            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False only for a Custom span with an enabled end date that
    ''' EffectiveDateCalculationTime has reached: the end date plus time when an end time is
    ''' enabled, otherwise the end date alone. In that case control leaves the Select without a
    ''' Return, so the default False is returned. Other choices, an undefined choice or an
    ''' open-ended Custom span return True.
    ''' </summary>
    Public ReadOnly Property IsTimespanRelativeOrStillOpen() As Boolean
        Get
            If Filter.TimeSpanSpecification.IsDefinedTimeSpanChoice Then
                Select Case Filter.TimeSpanSpecification.TimeSpanChoice
                    Case ChartFilterTimeSpan.ETimeSpanChoice.Custom
                        If Filter.TimeSpanSpecification.EnabledTimeSpanEndDate Then
                            If Filter.TimeSpanSpecification.EnabledTimeSpanEndTime Then
                                If EffectiveDateCalculationTime < Filter.TimeSpanEndDateAndTime Then
                                    Return True
                                End If
                            Else
                                If EffectiveDateCalculationTime < Filter.TimeSpanEndDate Then
                                    Return True
                                End If
                            End If
                        Else
                            Return True
                        End If

                    Case Else
                        Return True

                End Select
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Until the setter runs, each read returns a fresh Now without setting the initialized flag,
    ''' so two reads can differ. After a set, every read returns the same fixed time.
    ''' </summary>
    Public Property EffectiveDateCalculationTime() As Date
        Get
            If Not InitializedEffectiveDateCalculationTime Then
                m_dtmEffectiveDateCalculationTime = DateAndTime.Now
            End If

            Return m_dtmEffectiveDateCalculationTime
        End Get
        Set(value As Date)
            m_dtmEffectiveDateCalculationTime = value
            InitializedEffectiveDateCalculationTime = True
        End Set
    End Property

    Private Property InitializedEffectiveDateCalculationTime() As Boolean
        Get
            Return m_blnInitializedEffectiveDateCalculationTime
        End Get
        Set(value As Boolean)
            m_blnInitializedEffectiveDateCalculationTime = value
        End Set
    End Property

    ''' <summary>
    ''' An explicitly set value overrides the filter's start. Nothing resets the override flag, so
    ''' the override stays once set.
    ''' </summary>
    Public Property EffectiveStartDate As Date
        Get
            If HasEffectiveStartDate Then
                Return m_dtmEffectiveStartDate
            Else
                Return Filter.TimeSpanStartDateAndTime
            End If
        End Get
        Set(value As Date)
            m_dtmEffectiveStartDate = value
            HasEffectiveStartDate = True
        End Set
    End Property

    Private Property HasEffectiveStartDate As Boolean
        Get
            Return m_blnHasEffectiveStartDate
        End Get
        Set(value As Boolean)
            m_blnHasEffectiveStartDate = value
        End Set
    End Property

    ''' <summary>
    ''' Same override rule as EffectiveStartDate, applied to the end. IsUpdateable compares this
    ''' value with today's midnight, so setting it can change that result.
    ''' </summary>
    Public Property EffectiveEndDate As Date
        Get
            If HasEffectiveEndDate Then
                Return m_dtmEffectiveEndDate
            Else
                Return Filter.TimeSpanEndDateAndTime
            End If
        End Get
        Set(value As Date)
            m_dtmEffectiveEndDate = value
            HasEffectiveEndDate = True
        End Set
    End Property

    Private Property HasEffectiveEndDate As Boolean
        Get
            Return m_blnHasEffectiveEndDate
        End Get
        Set(value As Boolean)
            m_blnHasEffectiveEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Utilization charts use the filter's own description. Otherwise the text has an "Effective
    ''' time span" line only when an override exists, then the specified span unless its choice is
    ''' All or undefined. Example: a start override alone plus a Custom filter with both dates gives
    ''' "Effective time span: from &lt;start&gt;", a line break, then "Specified time span =
    ''' &lt;name&gt;: from &lt;filter start&gt; to &lt;filter end&gt;".
    ''' </summary>
    Public ReadOnly Property EffectiveTimeSpanDescription As String
        Get
            Dim sb As StringBuilder
            Dim rF As ChartFilter

            Select Case ChartType
                Case EChartType.MachineUtilization
                    Return Filter.TimeSpanDescription
            End Select

            sb = New StringBuilder

            If HasEffectiveStartDate Or HasEffectiveEndDate Then
                sb.Append("Effective time span: ")
                If HasEffectiveStartDate Then
                    If HasEffectiveEndDate Then
                        sb.AppendFormat("from {0} to {1}", EffectiveStartDate, EffectiveEndDate)
                    Else
                        sb.AppendFormat("from {0}", EffectiveStartDate)
                    End If
                Else
                    sb.AppendFormat("to {0}", EffectiveEndDate)
                End If

                sb.AppendLine()
            End If

            rF = Filter
            If rF.TimeSpanSpecification.IsDefinedTimeSpanChoice Then
                Select Case rF.TimeSpanSpecification.TimeSpanChoice
                    Case ChartFilterTimeSpan.ETimeSpanChoice.All

                    Case Else
                        sb.AppendFormat("Specified time span = {0}", rF.TimeSpanSpecification.TimeSpanChoiceName)

                        Select Case rF.TimeSpanSpecification.TimeSpanChoice
                            Case ChartFilterTimeSpan.ETimeSpanChoice.Custom
                                ' Only Custom spans add dates; a Custom span with neither date
                                ' enabled shows just its name.
                                If rF.EnabledTimeSpanStartDate Or rF.EnabledTimeSpanEndDate Then
                                    sb.Append(": ")

                                    If rF.EnabledTimeSpanStartDate Then
                                        If rF.EnabledTimeSpanEndDate Then
                                            sb.AppendFormat("from {0} to {1}", rF.TimeSpanStartDateAndTime, rF.TimeSpanEndDateAndTime)
                                        Else
                                            sb.AppendFormat("from {0}", rF.TimeSpanStartDateAndTime)
                                        End If
                                    Else
                                        sb.AppendFormat("to {0}", rF.TimeSpanEndDateAndTime)
                                    End If
                                End If
                        End Select
                End Select
            End If
            rF = Nothing

            Return sb.ToString
        End Get
    End Property
#End Region

#End Region 'Properties

    ''' <summary>
    ''' Undefined is the zero value, the field default and the fallback when parsing fails; IsValid
    ''' rejects it.
    ''' </summary>
    Public Enum EChartType
        Undefined
        MachineUtilization
        Machine7Day
        DncFileDownload
        DncFileUpload
        DncFileTransfer
        Machine1DaySummary
        Machine1DayDetails
    End Enum

#Region "DbConfigParameters"

    ''' <summary>
    ''' Maps the two database kinds to their connection strings; any other EDbTypeId throws
    ''' ArgumentOutOfRangeException instead of returning a value.
    ''' </summary>
    Default Public Overrides ReadOnly Property ConnectionString(typeId As EDbTypeId) As String
        Get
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
    Public ReadOnly Property DbConfig() As DbConfiguration
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Exposes the DbProviderId read from the file as the base class's provider id.
    ''' </summary>
    Public Overrides ReadOnly Property BaseDbProviderId() As EDbProviderId
        Get
            Return DbProviderId
        End Get
    End Property
#End Region

End Class
