Imports Sf703ToolsCommon

''' <summary>
''' The OleDb stand-in (stubs/OleDb) under the library's own queries on the sample databases.
''' </summary>
Public Class DbStandInTests

    Private Shared Function OpenSample() As MEvDataRecords
        Dim strFolder As String = SampleDb.Create()
        Utility.Parameters = ChartParameters.Parse(SampleDb.WriteCommandFile(strFolder, ChartParameters.EChartType.Machine7Day, Nothing))
        Return Utility.MyData.MachineEventHandler.DataRecords
    End Function

    Private Shared Function Cycle() As MEvDataItem
        Return Utility.MyData.MachineEventHandler.DataItems.ItemByDataItemNumber(101)
    End Function

    <Fact>
    Public Sub MachineToolsRefreshReadsConnectionsInKeyOrder()
        OpenSample()
        Dim mts As MachineTools = MachineTools.Create()
        mts.Refresh()
        Assert.Equal({"Mill-01", "Lathe-02", "Router-03"}, mts.Cast(Of MachineTool).Select(Function(m) m.Name).ToArray())
        Assert.True(mts.ItemByKey("K:2").IsRemoteRequestCommandEnabled)
        Assert.False(mts.ItemByKey("K:1").IsRemoteRequestCommandEnabled)
    End Sub

    ''' <summary>
    ''' SELECT TOP 1 ... ORDER BY ... DESC: the latest stamp, read from its stored text.
    ''' </summary>
    <Fact>
    Public Sub SelectTopGivesTheLatestEventTime()
        Dim records As MEvDataRecords = OpenSample()
        Assert.Equal(#12/13/2026 9:00:00 AM#, records.GetMostRecentEventTime(Cycle(), Utility.MyData.MachineTools.ItemByKey("K:2")))
    End Sub

    ''' <summary>
    ''' The session count query has "5AND" in it; Lathe-02's last session is still open.
    ''' </summary>
    <Fact>
    Public Sub NumberGluedToAndStillCountsSessions()
        Dim records As MEvDataRecords = OpenSample()
        Dim r As MEvDateRange = records.GetDateRange(Cycle(), Utility.MyData.MachineTools.ItemByKey("K:2"), MEvDataRecords.EEditedFilter.CurrentAll)
        Assert.Equal(13, r.SessionCount)
        Assert.Equal(#12/7/2026 6:30:00 AM#, r.BeginDate)
        Assert.Equal(#12/13/2026 9:00:00 AM#, r.EndDate)
    End Sub

    ''' <summary>
    ''' A whole MachEv2 row through ReadFromDataRecord: dates stored as text, integers as Int64,
    ''' serial numbers as text and a boolean as 1.
    ''' </summary>
    <Fact>
    Public Sub TypedGettersReadTheStoredForms()
        Dim records As MEvDataRecords = OpenSample()
        ' Records come only from the database; this one just says where to look after.
        Dim rAfter As MEvDataRecord = Activator.CreateInstance(GetType(MEvDataRecord), True)
        GetType(MEvDataRecord).GetProperty("ConnectionId").SetValue(rAfter, 1)
        GetType(MEvDataRecord).GetProperty("DataItemNumber").SetValue(rAfter, 101)
        GetType(MEvDataRecord).GetProperty("DateTimeStamp").SetValue(rAfter, #12/7/2026 9:30:00 AM#)
        Dim r As MEvDataRecord = records.GetNextRecord(MEvConstants.EMEvValueRoleId.SessionClose, rAfter, Cycle())
        Assert.Equal(#12/7/2026 12:00:00 PM#, r.DateTimeStamp)
        Assert.Equal(#12/7/2026 10:00:00 AM#, r.ElapsedTime.StartTime)
        Assert.Equal(TimeSpan.FromMinutes(30), r.IdleTime.Span)
        Assert.Equal("1003", r.StartSerialNumber)
        Assert.Equal(MEvConstants.EMEvValueRoleId.SessionClose, r.Value.RoleId)
        Assert.True(r.AdjustedIdle.IsAdjusted)
        Assert.Equal(300, r.AdjustedIdle.Seconds)
    End Sub
End Class
