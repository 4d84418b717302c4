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

    ''' <summary>
    ''' Job 1, listing the machine tools: Connections in key order, its CCLMode read as 0/1, and a
    ''' selection by key in list order that leaves out unknown keys.
    ''' </summary>
    <Fact>
    Public Sub MachineToolsRefreshReadsConnectionsInKeyOrder()
        OpenSample()
        Dim mts As MachineTools = MachineTools.Create()
        mts.Refresh()
        Assert.Equal({"Mill-01", "Lathe-02", "Router-03"}, mts.Cast(Of MachineTool).Select(Function(m) m.Name).ToArray())
        Assert.True(mts.ItemByKey("K:2").IsRemoteRequestCommandEnabled)
        Assert.False(mts.ItemByKey("K:1").IsRemoteRequestCommandEnabled)
        Assert.Equal({"Router-03", "Mill-01"}, mts.GetSelection(New List(Of String) From {"K:3", "K:9", "K:1"}).Select(Function(m) m.Name).ToArray())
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
        Dim r As MEvDataRecord = records.GetNextRecord(MEvConstants.EMEvValueRoleId.SessionClose, rAfter, Utility.MyData.MachineEventHandler.DataItems.ItemByDataItemNumber(101))
        Assert.Equal(#12/7/2026 12:00:00 PM#, r.DateTimeStamp)
        Assert.Equal(#12/7/2026 10:00:00 AM#, r.ElapsedTime.StartTime)
        Assert.Equal(TimeSpan.FromMinutes(30), r.IdleTime.Span)
        Assert.Equal("1003", r.StartSerialNumber)
        Assert.Equal(MEvConstants.EMEvValueRoleId.SessionClose, r.Value.RoleId)
        Assert.True(r.AdjustedIdle.IsAdjusted)
        Assert.Equal(300, r.AdjustedIdle.Seconds)
    End Sub
End Class
