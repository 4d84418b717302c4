Imports Sf703ToolsCommon

''' <summary>
''' Machines, data items, state lists and their membership, read from the sample Primary database
''' through Utility.MyData.
''' </summary>
<Collection("Utility")>
Public Class DataModelTests

    ''' <summary>
    ''' A data item as another part holds it (ZalvaNix's DataItem): only its record id counts.
    ''' </summary>
    Private Class OtherDataItem
        Implements IMEvDataItem, IMemberItem
        Public ReadOnly Property BaseRecordId As Integer Implements IMEvDataItem.BaseRecordId, IMemberItem.ItemId
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property BaseDataItemName As String Implements IMEvDataItem.BaseDataItemName
            Get
                Return "Other"
            End Get
        End Property
        Public ReadOnly Property BaseDataItemNumber As Integer Implements IMEvDataItem.BaseDataItemNumber
            Get
                Return 999
            End Get
        End Property
    End Class

    Private Shared Function OpenSample(Optional ByVal strFolder As String = Nothing) As MEvHandler
        Utility.Parameters = ChartParameters.Parse(SampleDb.WriteCommandFile(If(strFolder, SampleDb.Create()), ChartParameters.EChartType.Machine7Day, Nothing))
        Return Utility.MyData.MachineEventHandler
    End Function

    <Fact>
    Public Sub LoadDataItemsWithTheirStateListAndValues()
        Dim h As MEvHandler = OpenSample()
        Dim sl As MEvStateList = Assert.IsType(Of MEvStateList)(h.DataItems.ItemByKey("K:2").Properties.ValueList)
        Assert.Equal("Machine States", sl.Name)
        Dim values As MEvStateValues = CType(sl.ValueListValues, MEvStateValues)
        values.Refresh()
        Assert.Equal({"Running", "Setup", "Down"}, values.Select(Function(v) v.DataValueRRCLabel).ToArray())
        ' The library holds no session lists, so the session data item has no value list.
        Assert.Null(h.DataItems.ItemByKey("K:1").Properties.ValueList)
    End Sub

    <Fact>
    Public Sub MembershipFindsContainersOfItsOwnItemTypeOnly()
        Dim strFolder As String = SampleDb.Create()
        Dim h As MEvHandler = OpenSample(strFolder)
        Dim c As MemberItemContainers = h.StateListDataItem(MEvDataItem.Create(2))
        ' A load that fails (the membership table is gone) is tried again by the next call.
        ChartTests.ExecuteHistory(strFolder, "ALTER TABLE [ME2StateListME2DataItem] RENAME TO [Away]", "Primary")
        c.Refresh()
        Assert.Empty(c)
        ChartTests.ExecuteHistory(strFolder, "ALTER TABLE [Away] RENAME TO [ME2StateListME2DataItem]", "Primary")
        c.Refresh()
        Assert.Equal(1, Assert.Single(c).ContainerId)
        c = h.StateListDataItem(MEvDataItem.Create(1))
        c.Refresh()
        Assert.Empty(c)
        c = h.StateListDataItem(New OtherDataItem)
        c.Refresh()
        Assert.False(c.IsValid)
        Assert.Empty(c)
    End Sub

    <Fact>
    Public Sub ItemByReferenceMatchesRecordIdNotNumber()
        Dim h As MEvHandler = OpenSample()
        Assert.Equal("Machine State", h.DataItems.ItemByReference(New OtherDataItem).ItemName)
    End Sub

    <Fact>
    Public Sub StateListsAreEqualByRecordId()
        Dim h As MEvHandler = OpenSample()
        h.StateLists.Refresh()
        Dim sl As MEvStateList = h.StateLists.Item(0)
        Dim other As IMemberContainer = New MEvStateLists().ContainerById(sl.RecordId)
        Assert.NotSame(sl, other)
        Assert.True(sl.Equals(other))
        Assert.False(sl.Equals(MEvStateList.MakeUninitialized()))
    End Sub
End Class
