Imports System.IO
Imports Sf703ToolsCommon

''' <summary>
''' Session records of the sample History database (Cycle, 101, on Mill-01, 1) through
''' Utility.MyData.MachineEventHandler.DataRecords: date range and counts, record lookups, the
''' session edit, and the SQL helpers. Each test opens a fresh sample database.
''' </summary>
<Collection("Utility")>
Public Class RecordTests

    Private Class TestUser
        Implements MEvDataRecords.IUser
        Public ReadOnly Property Name As String Implements MEvDataRecords.IUser.Name
            Get
                Return "tester"
            End Get
        End Property
        Public ReadOnly Property Id As Integer Implements MEvDataRecords.IUser.Id
            Get
                Return 7
            End Get
        End Property
    End Class

    Private m_Item As MEvDataItem
    Private m_Mill As MachineTool

    ''' <summary>
    ''' Points Utility at a fresh sample database through a chart command file, as the chart
    ''' program does.
    ''' </summary>
    Private Function OpenSample(Optional ByVal strProvider As String = Nothing) As String
        Dim strFile As String = SampleDb.WriteCommandFile(SampleDb.Create(), ChartParameters.EChartType.Machine7Day, Nothing)
        If strProvider IsNot Nothing Then
            File.WriteAllText(strFile, File.ReadAllText(strFile).Replace("MicrosoftAccess", strProvider))
        End If
        Utility.Parameters = ChartParameters.Parse(strFile)
        m_Item = CType(Utility.MyData.MachineEventHandler.DataItems.ItemByDataItemNumber(101), MEvDataItem)
        m_Mill = Utility.MyData.MachineTools.ItemById(1)
        Return strFile
    End Function

    Private ReadOnly Property Records As MEvDataRecords
        Get
            Return Utility.MyData.MachineEventHandler.DataRecords
        End Get
    End Property

    ''' <summary>
    ''' Thursday 2026-12-10 on Mill-01: open 07:00, close 09:30, open 10:00, close 12:00, ...
    ''' </summary>
    Private Function Thursday(ByVal enmFilter As MEvDataRecords.EEditedFilter) As List(Of MEvSessionHistoryItem)
        Return MEvSessionHistoryListViewData.GetSessionItems(m_Item, m_Mill, #12/10/2026#, #12/10/2026 11:59:59 PM#, enmFilter)
    End Function

    <Fact>
    Public Sub DateRangeAndSessionCounts()
        OpenSample()
        Dim r As MEvDateRange = Records.GetDateRange(m_Item, m_Mill, MEvDataRecords.EEditedFilter.CurrentAll)
        Assert.Equal(#12/7/2026 7:00:00 AM#, r.BeginDate)
        Assert.Equal(#12/12/2026 11:00:00 AM#, r.EndDate)
        Assert.Equal(16, r.SessionCount)
        Assert.Equal(3, Records.GetSessionCountForTimeSpan(m_Item, m_Mill, #12/7/2026#, #12/7/2026 11:59:59 PM#, MEvDataRecords.EEditedFilter.CurrentAll))
    End Sub

    ''' <summary>
    ''' Wednesday's first close was edited (RecordVersion 2): it alone counts as edited, and the
    ''' unedited count keeps the larger of three opens and two original closes.
    ''' </summary>
    <Fact>
    Public Sub EditedFilterSeparatesOriginalAndEditedRecords()
        OpenSample()
        Dim dtmStart As Date = #12/9/2026#
        Dim dtmEnd As Date = #12/9/2026 11:59:59 PM#
        Assert.Equal(1, Records.GetSessionCountForTimeSpan(m_Item, m_Mill, dtmStart, dtmEnd, MEvDataRecords.EEditedFilter.EditedOnly))
        Assert.Equal(3, Records.GetSessionCountForTimeSpan(m_Item, m_Mill, dtmStart, dtmEnd, MEvDataRecords.EEditedFilter.DefaultOnly))
        Assert.Equal(0, Records.GetSessionCountForTimeSpan(m_Item, m_Mill, #12/8/2026#, #12/8/2026 11:59:59 PM#, MEvDataRecords.EEditedFilter.EditedOnly))
        Dim r As MEvDateRange = Records.GetDateRange(m_Item, m_Mill, MEvDataRecords.EEditedFilter.EditedOnly)
        Assert.Equal(#12/9/2026 9:40:00 AM#, r.BeginDate)
        Assert.Equal(1, r.SessionCount)
    End Sub

    <Fact>
    Public Sub RecordLookupsAndDisplayText()
        OpenSample()
        Dim items As List(Of MEvSessionHistoryItem) = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)
        Dim drOpen As MEvDataRecord = items(2).DataRecord
        Dim drClose As MEvDataRecord = items(3).DataRecord
        Assert.Equal(MEvConstants.EMEvValueRoleId.SessionClose, drClose.Value.RoleId)

        Assert.Equal(#12/10/2026 10:00:00 AM#, Records.GetStart(drClose).DateTimeStamp)
        Assert.Equal(#12/10/2026 11:00:00 AM#, Records.GetMarks(drClose).Single.DateTimeStamp)
        Assert.Equal(drClose.Id, Records.GetNextRecord(MEvConstants.EMEvValueRoleId.SessionClose, drOpen, m_Item).Id)
        Assert.Equal(#12/12/2026 11:00:00 AM#, Records.GetMostRecentEventTime(m_Item, m_Mill))

        Dim strText As String = drClose.FormatForDisplay(ChtDataRecord.EFormat.CurrentData, ChtDataRecord.FormatContext.Create(ChtDataRecord.FormatContext.ContextTypeId.Singleton))
        Assert.Contains("Mark 1: ", strText)
        Assert.Contains("Time: " & #12/10/2026 11:00:00 AM#.ToString(), strText)

        ' A value's data prints the field of its own data type.
        Dim v As New MEvDataRecord.MEvDataRecordValue With {.DataTypeId = MEvConstants.EMEvValueDataTypeId.Integer, .DataAsInteger = 42, .DataAsFloat = 0.5}
        Assert.Equal("42", v.DataValueToString)
    End Sub

    ''' <summary>
    ''' Moving Thursday's first close from 09:30 to 09:45 writes a current copy with the same
    ''' serial number and version 2, and the original stops being current.
    ''' </summary>
    <Fact>
    Public Sub SaveChangesWritesEditedCopyAndReplacesOriginal()
        OpenSample()
        Dim item As MEvSessionHistoryItem = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)(1)
        item.GetUpdatedValues().SetNewTimestamp(PendingChange.EChangeId.EndTime, #12/10/2026 9:45:00 AM#)
        Dim drNew As MEvDataRecord = Nothing
        Dim drNewStart As MEvDataRecord = Nothing

        Assert.True(Records.SaveChanges(MEvDataRecords.EChangeType.EndRecord, item, MEvDataRecords.EditingUserAndDate.Create(New TestUser, #12/11/2026 8:00:00 AM#), drNew, drNewStart))

        Assert.Equal(#12/10/2026 9:45:00 AM#, drNew.DateTimeStamp)
        Assert.Equal(item.DataRecord.SerialNumber, drNew.SerialNumber)
        Assert.Equal(2, drNew.RecordVersion)
        Assert.NotEqual(item.DataRecord.Id, drNew.Id)
        ' The idle before the session is kept; only the run grows by the 15 minutes.
        Assert.Equal({item.DataRecord.IdleTime.Span, item.DataRecord.ElapsedTime.Span.Add(TimeSpan.FromMinutes(15))}, {drNew.IdleTime.Span, drNew.ElapsedTime.Span})
        Assert.Null(drNewStart)
        Dim lstCloses = Thursday(MEvDataRecords.EEditedFilter.CurrentAll).Where(Function(i) i.DataRecord.SerialNumber = drNew.SerialNumber).ToList
        Assert.Equal(drNew.Id, lstCloses.Single.DataRecord.Id)
        Assert.Equal(2, Records.GetDateRange(m_Item, m_Mill, MEvDataRecords.EEditedFilter.EditedOnly).SessionCount)
    End Sub

    ''' <summary>
    ''' An edited copy keeps the original's value type, so the session can be edited again:
    ''' Thursday's first session (07:00 to 09:30) gets the end 09:45, then the start 07:15.
    ''' </summary>
    <Fact>
    Public Sub EditedSessionCanBeEditedAgain()
        OpenSample()
        Dim ud As MEvDataRecords.EditingUserAndDate = MEvDataRecords.EditingUserAndDate.Create(New TestUser, #12/11/2026 8:00:00 AM#)
        Dim item As MEvSessionHistoryItem = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)(1)
        item.GetUpdatedValues().SetNewTimestamp(PendingChange.EChangeId.EndTime, #12/10/2026 9:45:00 AM#)
        Assert.True(Records.SaveChanges(MEvDataRecords.EChangeType.EndRecord, item, ud, Nothing, Nothing))

        item = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)(1)
        item.GetUpdatedValues().SetNewTimestamp(PendingChange.EChangeId.StartTime, #12/10/2026 7:15:00 AM#)
        Assert.True(Records.SaveChanges(MEvDataRecords.EChangeType.EndRecord, item, ud, Nothing, Nothing))

        Dim items As List(Of MEvSessionHistoryItem) = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)
        Assert.Equal({#12/10/2026 7:15:00 AM#, #12/10/2026 7:15:00 AM#, #12/10/2026 9:45:00 AM#},
                     {items(0).DataRecord.DateTimeStamp, items(1).DataRecord.ElapsedTime.StartTime, items(1).DataRecord.DateTimeStamp})
    End Sub

    <Fact>
    Public Sub SaveChangesWithoutChangesWritesNothing()
        OpenSample()
        Dim item As MEvSessionHistoryItem = Thursday(MEvDataRecords.EEditedFilter.CurrentAll)(1)
        Assert.False(Records.SaveChanges(MEvDataRecords.EChangeType.EndRecord, item, MEvDataRecords.EditingUserAndDate.Create(New TestUser, Now), Nothing, Nothing))
        Assert.Equal(1, Records.GetDateRange(m_Item, m_Mill, MEvDataRecords.EEditedFilter.EditedOnly).SessionCount)
    End Sub

    <Fact>
    Public Sub SqlHelpers()
        Assert.Equal("'it''s ''x'''", Utility.SQLQuote("it's 'x'"))
        Assert.Equal("1", Utility.SQLBoolean(True))
        Assert.Equal("0", Utility.SQLBoolean(False))
        Assert.Equal("[MachEv2].[Id]", Utility.SQLTableField("MachEv2", "Id"))
    End Sub

    ''' <summary>
    ''' Access takes month-first #...# literals, SQL Server quoted ISO text.
    ''' </summary>
    <Fact>
    Public Sub DateLiteralsFollowTheProvider()
        Dim dtm As Date = #12/7/2026 9:05:03 AM#
        OpenSample()
        Assert.Equal("#12-07-2026 09:05:03#", Utility.SQLDateTime(dtm))
        Assert.Equal("#12-07-2026#", Utility.SQLDateOnly(dtm))
        Assert.Equal("#09:05:03#", Utility.SQLTimeOnly(dtm))
        OpenSample(DbConfiguration.EDbProviderId.MicrosoftSqlServer.ToString)
        Assert.Equal("'2026-12-07 09:05:03'", Utility.SQLDateTime(dtm))
        Assert.Equal("'2026-12-07'", Utility.SQLDateOnly(dtm))
        Assert.Equal("'09:05:03'", Utility.SQLTimeOnly(dtm))
    End Sub

End Class
