Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' The time span of a report filter as the command file specifies it: the choice (All, Custom or
''' a span relative to the calculation time), the styles the relative limits are computed with,
''' and for Custom the start and end that were given.
''' </summary>
Public Class ChartFilterTimeSpan

#Region "Constants"
    Private Const m_strcChoice As String = "Choice"
    Private Const m_strcStartOfDayTimeStyle As String = "StartOfDayTimeStyle"
    Private Const m_strcYearQuarterMonthStyle As String = "YearQuarterMonthStyle"
    Private Const m_strcStartDate As String = "StartDate"
    Private Const m_strcStartTime As String = "StartTime"
    Private Const m_strcEndDate As String = "EndDate"
    Private Const m_strcEndTime As String = "EndTime"
#End Region

    ''' <summary>
    ''' The command file names the choice; a number is accepted as well.
    ''' </summary>
    Public Enum ETimeSpanChoice
        All
        Custom
        Today
        Yesterday
        Last7Days
        Last8Days
        ThisWeek
        LastWeek
        Last4Weeks
        Last13Weeks
        Last52Weeks
        ThisMonth
        LastMonth
        Last3Months
        Last12Months
        ThisQuarter
        LastQuarter
        ThisYear
        LastYear
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' An empty specification: All, with the configured default styles.
    ''' </summary>
    Friend Shared Function CreateEmpty() As ChartFilterTimeSpan
        Return New ChartFilterTimeSpan
    End Function

    ''' <summary>
    ''' Reads the TimeSpan element: attributes Choice, StartOfDayTimeStyle and
    ''' YearQuarterMonthStyle, and the Custom limits as StartDate, StartTime, EndDate and EndTime
    ''' elements, each with an Enabled attribute. An unknown name keeps the default.
    ''' </summary>
    Friend Shared Function FromXmlElement(ByVal eTimeSpan As XElement) As ChartFilterTimeSpan
        Dim r As New ChartFilterTimeSpan
        Dim a As XAttribute
        Dim z As XElement

        For Each a In eTimeSpan.Attributes
            Try
                Select Case a.Name.LocalName
                    Case m_strcChoice
                        r.TimeSpanChoice = CType([Enum].Parse(GetType(ETimeSpanChoice), a.Value), ETimeSpanChoice)
                    Case m_strcStartOfDayTimeStyle
                        r.StartOfDayTimeStyle = CType([Enum].Parse(GetType(ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum), a.Value), ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum)
                    Case m_strcYearQuarterMonthStyle
                        r.YearQuarterMonthStyle = CType([Enum].Parse(GetType(ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum), a.Value), ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum)
                End Select
            Catch ex As ArgumentException
            End Try
        Next a

        For Each z In eTimeSpan.Elements
            Select Case z.Name.LocalName
                Case m_strcStartDate
                    r.EnabledTimeSpanStartDate = Utility.GetAttributeEnabled(z)
                    r.TimeSpanStartDate = ParseDate(z, r.EnabledTimeSpanStartDate)
                Case m_strcStartTime
                    r.EnabledTimeSpanStartTime = Utility.GetAttributeEnabled(z)
                    r.TimeSpanStartTime = ParseDate(z, r.EnabledTimeSpanStartTime)
                Case m_strcEndDate
                    r.EnabledTimeSpanEndDate = Utility.GetAttributeEnabled(z)
                    r.TimeSpanEndDate = ParseDate(z, r.EnabledTimeSpanEndDate)
                Case m_strcEndTime
                    r.EnabledTimeSpanEndTime = Utility.GetAttributeEnabled(z)
                    r.TimeSpanEndTime = ParseDate(z, r.EnabledTimeSpanEndTime)
            End Select
        Next z

        Return r
    End Function

    ''' <summary>
    ''' Dates and times are written as yyyy-MM-dd and HH:mm:ss. A disabled limit is not read.
    ''' </summary>
    Private Shared Function ParseDate(ByVal z As XElement, ByVal blnEnabled As Boolean) As Date
        If blnEnabled Then
            Return Date.Parse(z.Value, CultureInfo.InvariantCulture)
        Else
            Return Nothing
        End If
    End Function

#Region "Properties"
    Public Property TimeSpanChoice As ETimeSpanChoice = ETimeSpanChoice.All

    Public ReadOnly Property IsDefinedTimeSpanChoice As Boolean
        Get
            Return [Enum].IsDefined(GetType(ETimeSpanChoice), TimeSpanChoice)
        End Get
    End Property

    ''' <summary>
    ''' The choice in words: Last7Days gives "Last 7 Days".
    ''' </summary>
    Public ReadOnly Property TimeSpanChoiceName As String
        Get
            Return Regex.Replace(TimeSpanChoice.ToString, "(?<=[a-z])(?=[A-Z0-9])|(?<=[0-9])(?=[A-Z])", " ")
        End Get
    End Property

    Public Property StartOfDayTimeStyle As ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleIdEnum = ZenvoRio.Configuration.ReportFilterStartOfDayTimeStyleDefault
    Public Property YearQuarterMonthStyle As ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleIdEnum = ZenvoRio.Configuration.ReportFilterYearQuarterMonthStyleDefault

    Public Property EnabledTimeSpanStartDate As Boolean
    Public Property EnabledTimeSpanStartTime As Boolean
    Public Property EnabledTimeSpanEndDate As Boolean
    Public Property EnabledTimeSpanEndTime As Boolean
    Public Property TimeSpanStartDate As Date
    Public Property TimeSpanStartTime As Date
    Public Property TimeSpanEndDate As Date
    Public Property TimeSpanEndTime As Date
#End Region

End Class
