Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Xml.Linq

''' <summary>
''' The report filter of a chart command file (its Report3Filter element): the machines and data
''' items chosen by key, the event identifier, the time span and the shift. A relative time span is
''' turned into its start and end when the filter is read.
''' </summary>
''' <remarks>
''' The element reads, with every part optional:
''' &lt;Report3Filter&gt;
'''   &lt;MachineSelection Enabled="1"&gt;&lt;Machine Key="K:1"/&gt;...&lt;/MachineSelection&gt;
'''   &lt;EventDataItem Enabled="1"&gt;&lt;DataItem Key="K:2"/&gt;...&lt;/EventDataItem&gt;
'''   &lt;EventIdentifier Enabled="0" Value=""/&gt;
'''   &lt;TimeSpan Choice="Custom" StartOfDayTimeStyle="Standard" YearQuarterMonthStyle="Calendar"&gt;
'''     &lt;StartDate Enabled="1"&gt;2026-12-07&lt;/StartDate&gt; (StartTime, EndDate, EndTime alike)
'''   &lt;/TimeSpan&gt;
'''   &lt;TimeShift SpansMidnight="0"&gt;&lt;Start Enabled="1"&gt;06:00:00&lt;/Start&gt;&lt;End Enabled="1"&gt;14:00:00&lt;/End&gt;&lt;/TimeShift&gt;
''' &lt;/Report3Filter&gt;
''' The first data item is the primary one; the others are secondary.
''' </remarks>
Public Class ChartFilter

#Region "Constants"
    Private Const m_strcMachineSelection As String = "MachineSelection"
    Private Const m_strcMachine As String = "Machine"
    Private Const m_strcEventDataItem As String = "EventDataItem"
    Private Const m_strcDataItem As String = "DataItem"
    Private Const m_strcKey As String = "Key"
    Private Const m_strcEventIdentifier As String = "EventIdentifier"
    Private Const m_strcValue As String = "Value"
    Private Const m_strcTimeSpan As String = "TimeSpan"
    Private Const m_strcTimeShift As String = "TimeShift"
    Private Const m_strcSpansMidnight As String = "SpansMidnight"
    Private Const m_strcStart As String = "Start"
    Private Const m_strcEnd As String = "End"
#End Region

    ''' <summary>
    ''' Special_1Day shows one day split by hour; the file transfer chart switches to it when a day
    ''' holds too much data.
    ''' </summary>
    Public Enum EDisplayMode
        Normal_7Day
        Special_1Day
    End Enum

    Private m_lstMachineKeys As New List(Of String)
    Private m_lstDataItemKeys As New List(Of String)

    Private Sub New()
    End Sub

    Public Shared Function CreateEmpty() As ChartFilter
        Return New ChartFilter
    End Function

    ''' <summary>
    ''' Keys are resolved when the items are asked for, through the data of Utility.MyData,
    ''' which reads the primary database of the parameters being parsed.
    ''' </summary>
    Public Shared Function FromXmlElement(ByVal strPrimaryConnectionString As String, ByVal eFilter As XElement) As ChartFilter
        Dim f As New ChartFilter
        Dim z As XElement
        Dim e As XElement

        For Each z In eFilter.Elements
            Select Case z.Name.LocalName
                Case m_strcMachineSelection
                    f.EnabledMachineSelection = Utility.GetAttributeEnabled(z)
                    For Each e In z.Elements(m_strcMachine)
                        f.m_lstMachineKeys.Add(AttributeValue(e, m_strcKey))
                    Next e
                Case m_strcEventDataItem
                    f.EnabledEventDataItem = Utility.GetAttributeEnabled(z)
                    For Each e In z.Elements(m_strcDataItem)
                        f.m_lstDataItemKeys.Add(AttributeValue(e, m_strcKey))
                    Next e
                Case m_strcEventIdentifier
                    f.EnabledEventIdentifier = Utility.GetAttributeEnabled(z)
                    f.EventIdentifierValue = AttributeValue(z, m_strcValue)
                Case m_strcTimeSpan
                    f.TimeSpanSpecification = ChartFilterTimeSpan.FromXmlElement(z)
                Case m_strcTimeShift
                    f.TimeShiftSpansMidnight = Utility.GetAttributeBoolean(z, m_strcSpansMidnight)
                    For Each e In z.Elements
                        Select Case e.Name.LocalName
                            Case m_strcStart
                                f.EnabledTimeShiftStart = Utility.GetAttributeEnabled(e)
                                If f.EnabledTimeShiftStart Then f.TimeShiftStart = Date.Parse(e.Value, CultureInfo.InvariantCulture)
                            Case m_strcEnd
                                f.EnabledTimeShiftEnd = Utility.GetAttributeEnabled(e)
                                If f.EnabledTimeShiftEnd Then f.TimeShiftEnd = Date.Parse(e.Value, CultureInfo.InvariantCulture)
                        End Select
                    Next e
            End Select
        Next z

        f.ApplyTimeSpan(Now)
        Return f
    End Function

    Private Shared Function AttributeValue(ByVal e As XElement, ByVal strName As String) As String
        Dim a As XAttribute = e.Attribute(strName)
        If a Is Nothing Then Return "" Else Return a.Value.Trim
    End Function

    ''' <summary>
    ''' Sets the effective limits: none for All, the given ones for Custom, and for a relative
    ''' choice those of modTimeSpanRelativeLimit at dtmNow, start always and end when the choice
    ''' has one.
    ''' </summary>
    Private Sub ApplyTimeSpan(ByVal dtmNow As Date)
        Dim dtmStart As Date
        Dim dtmEnd As Date
        Dim blnEnd As Boolean

        With TimeSpanSpecification
            Select Case .TimeSpanChoice
                Case ChartFilterTimeSpan.ETimeSpanChoice.All
                Case ChartFilterTimeSpan.ETimeSpanChoice.Custom
                    SetTimeSpan(.EnabledTimeSpanStartDate, .TimeSpanStartDate, .EnabledTimeSpanStartTime, .TimeSpanStartTime, _
                                .EnabledTimeSpanEndDate, .TimeSpanEndDate, .EnabledTimeSpanEndTime, .TimeSpanEndTime)
                Case Else
                    If GetTimeSpanRelativeLimit(dtmNow, .TimeSpanChoice, .StartOfDayTimeStyle, .YearQuarterMonthStyle, dtmStart, blnEnd, dtmEnd) Then
                        SetTimeSpan(True, dtmStart.Date, True, dtmStart, blnEnd, dtmEnd.Date, blnEnd, dtmEnd)
                    End If
            End Select
        End With
    End Sub

    Private Sub SetTimeSpan(ByVal blnStartDate As Boolean, ByVal dtmStartDate As Date, ByVal blnStartTime As Boolean, ByVal dtmStartTime As Date, _
                            ByVal blnEndDate As Boolean, ByVal dtmEndDate As Date, ByVal blnEndTime As Boolean, ByVal dtmEndTime As Date)
        EnabledTimeSpanStartDate = blnStartDate
        TimeSpanStartDate = dtmStartDate.Date
        EnabledTimeSpanStartTime = blnStartTime
        TimeSpanStartTime = dtmStartTime
        EnabledTimeSpanEndDate = blnEndDate
        TimeSpanEndDate = dtmEndDate.Date
        EnabledTimeSpanEndTime = blnEndTime
        TimeSpanEndTime = dtmEndTime
    End Sub

#Region "Display Mode"
    Private m_enmDisplayMode As EDisplayMode = EDisplayMode.Normal_7Day
    Public Property DisplayMode As EDisplayMode
        Get
            Return m_enmDisplayMode
        End Get
        Private Set(value As EDisplayMode)
            m_enmDisplayMode = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the day of dtmDay by hour: the time span becomes that day.
    ''' </summary>
    Public Sub UseSpecial1Day(ByVal dtmDay As Date)
        DisplayMode = EDisplayMode.Special_1Day
        SetTimeSpan(True, dtmDay.Date, False, Nothing, True, dtmDay.Date.AddDays(1), False, Nothing)
    End Sub
#End Region

#Region "Machines and data items"
    Private m_blnEnabledMachineSelection As Boolean
    Public Property EnabledMachineSelection As Boolean
        Get
            Return m_blnEnabledMachineSelection
        End Get
        Private Set(value As Boolean)
            m_blnEnabledMachineSelection = value
        End Set
    End Property

    ''' <summary>
    ''' The machine keys in file order, whether or not the selection is enabled.
    ''' </summary>
    Public Function MachineSelectionObjectKeyList() As List(Of String)
        Return New List(Of String)(m_lstMachineKeys)
    End Function

    Private m_blnEnabledEventDataItem As Boolean
    Public Property EnabledEventDataItem As Boolean
        Get
            Return m_blnEnabledEventDataItem
        End Get
        Private Set(value As Boolean)
            m_blnEnabledEventDataItem = value
        End Set
    End Property

    ''' <summary>
    ''' The key of the primary data item; empty when none is given.
    ''' </summary>
    Public Function EventDataItemObjectKey() As String
        If m_lstDataItemKeys.Count = 0 Then Return "" Else Return m_lstDataItemKeys(0)
    End Function

    ''' <summary>
    ''' The primary data item, or Nothing when its key is not found.
    ''' </summary>
    Public Function GetEventDataItemObject() As MEvDataItem
        If m_lstDataItemKeys.Count = 0 Then Return Nothing
        Return Utility.MyData.MachineEventHandler.DataItems.ItemByKey(m_lstDataItemKeys(0))
    End Function

    ''' <summary>
    ''' The data items found for the keys, primary first; keys not found are left out.
    ''' </summary>
    Public Function GetEventDataItemList() As List(Of MEvDataItem)
        Dim lst As New List(Of MEvDataItem)
        Dim di As MEvDataItem
        For Each strKey As String In m_lstDataItemKeys
            di = Utility.MyData.MachineEventHandler.DataItems.ItemByKey(strKey)
            If di IsNot Nothing Then lst.Add(di)
        Next strKey
        Return lst
    End Function

    Private m_blnEnabledEventIdentifier As Boolean
    Public Property EnabledEventIdentifier As Boolean
        Get
            Return m_blnEnabledEventIdentifier
        End Get
        Private Set(value As Boolean)
            m_blnEnabledEventIdentifier = value
        End Set
    End Property

    Private m_strEventIdentifierValue As String = ""
    Public Property EventIdentifierValue As String
        Get
            Return m_strEventIdentifierValue
        End Get
        Private Set(value As String)
            m_strEventIdentifierValue = value
        End Set
    End Property
#End Region

#Region "Time span"
    Private m_TimeSpanSpecification As ChartFilterTimeSpan = ChartFilterTimeSpan.CreateEmpty
    Public Property TimeSpanSpecification As ChartFilterTimeSpan
        Get
            Return m_TimeSpanSpecification
        End Get
        Private Set(value As ChartFilterTimeSpan)
            m_TimeSpanSpecification = value
        End Set
    End Property

    Public Property EnabledTimeSpanStartDate As Boolean
    Public Property EnabledTimeSpanStartTime As Boolean
    Public Property EnabledTimeSpanEndDate As Boolean
    Public Property EnabledTimeSpanEndTime As Boolean
    Public Property TimeSpanStartDate As Date
    Public Property TimeSpanStartTime As Date
    Public Property TimeSpanEndDate As Date
    Public Property TimeSpanEndTime As Date

    ''' <summary>
    ''' The start date with the start time when that is enabled; the default Date when no start is
    ''' enabled.
    ''' </summary>
    Public ReadOnly Property TimeSpanStartDateAndTime As Date
        Get
            If Not EnabledTimeSpanStartDate Then Return Nothing
            If EnabledTimeSpanStartTime Then Return TimeSpanStartDate.Add(TimeSpanStartTime.TimeOfDay)
            Return TimeSpanStartDate
        End Get
    End Property

    Public ReadOnly Property TimeSpanEndDateAndTime As Date
        Get
            If Not EnabledTimeSpanEndDate Then Return Nothing
            If EnabledTimeSpanEndTime Then Return TimeSpanEndDate.Add(TimeSpanEndTime.TimeOfDay)
            Return TimeSpanEndDate
        End Get
    End Property

    ''' <summary>
    ''' Example: "Last Week: from 11/29/2026 00:00:00 to 12/06/2026 00:00:00"; All gives "All".
    ''' </summary>
    Public ReadOnly Property TimeSpanDescription As String
        Get
            Dim sb As New Text.StringBuilder(TimeSpanSpecification.TimeSpanChoiceName)
            If EnabledTimeSpanStartDate Or EnabledTimeSpanEndDate Then sb.Append(":")
            If EnabledTimeSpanStartDate Then sb.AppendFormat(" from {0}", TimeSpanStartDateAndTime)
            If EnabledTimeSpanEndDate Then sb.AppendFormat(" to {0}", TimeSpanEndDateAndTime)
            Return sb.ToString
        End Get
    End Property
#End Region

#Region "Shift"
    Public Property EnabledTimeShiftStart As Boolean
    Public Property EnabledTimeShiftEnd As Boolean
    Public Property TimeShiftStart As Date
    Public Property TimeShiftEnd As Date
    Public Property TimeShiftSpansMidnight As Boolean

    ''' <summary>
    ''' A start alone runs to midnight, an end alone from midnight; spanning midnight counts only
    ''' with both ends.
    ''' </summary>
    Public Function GetShift() As MEvShift
        Dim tsBegin As TimeSpan = TimeSpan.Zero
        Dim tsEnd As TimeSpan = TimeSpan.FromDays(1)
        If EnabledTimeShiftStart Then tsBegin = TimeShiftStart.TimeOfDay
        If EnabledTimeShiftEnd Then tsEnd = TimeShiftEnd.TimeOfDay
        Return MEvShift.Create(EnabledTimeShiftStart Or EnabledTimeShiftEnd, tsBegin, tsEnd, EnabledTimeShiftStart And EnabledTimeShiftEnd And TimeShiftSpansMidnight)
    End Function
#End Region

End Class
