''' <summary>
''' Example of the library's record jobs (the ones ZalvaNix's edit tab uses): it reads the
''' connection strings from a chart command file, lists the machines and data items, prints a
''' session data item's date range and session counts, and moves the end of one session by five
''' minutes. Usage: RecordsExample.exe commandfile.xml
''' </summary>
Module Program

    ''' <summary>
    ''' This supplies the editing user recorded with the saved change: the name is the
    ''' operating-system login name and the id is always 1.
    ''' </summary>
    Private Class ExampleUser
        Implements MEvDataRecords.IUser
        Public ReadOnly Property Name As String Implements MEvDataRecords.IUser.Name
            Get
                Return Environment.UserName
            End Get
        End Property
        Public ReadOnly Property Id As Integer Implements MEvDataRecords.IUser.Id
            Get
                Return 1
            End Get
        End Property
    End Class

    Function Main(ByVal args() As String) As Integer
        ' Only the first argument is read; with no argument, Parameters is left as it stands and
        ' the Nothing check below decides whether to stop.
        If args.Length > 0 Then Utility.Parameters = ChartParameters.Parse(args(0))
        If Utility.Parameters Is Nothing Then
            Console.WriteLine("usage: RecordsExample.exe <chart command file>")
            Return 1
        End If
        Dim data As SfData = Utility.MyData

        Console.WriteLine("Machines:")
        ' Each list is refreshed before it is enumerated, so it reflects the database at this
        ' point.
        data.MachineTools.Refresh()
        For Each mt As MachineTool In data.MachineTools
            Console.WriteLine("  {0,3}  {1}", mt.Id, mt.Name)
        Next
        Console.WriteLine("Data items:")
        data.MachineEventHandler.DataItems.Refresh()
        For Each di As MEvDataItem In data.MachineEventHandler.DataItems
            Console.WriteLine("  {0,3}  {1} ({2})", di.Properties.DataItemNumber, di.ItemName, di.Properties.ValueTypeName)
        Next

        ' First throws InvalidOperationException when no data item has the Session value type.
        Dim item As MEvDataItem = data.MachineEventHandler.DataItems.First(Function(d) d.Properties.ValueTypeId = MEvConstants.EMEvValueTypeId.Session)
        Dim machine As MachineTool = data.MachineTools(0)
        Dim records As MEvDataRecords = data.MachineEventHandler.DataRecords
        ' Nothing here means there are no records, and that case ends the run with code 0 rather
        ' than as an error.
        Dim r As MEvDateRange = records.GetDateRange(item, machine, MEvDataRecords.EEditedFilter.CurrentAll)
        If r Is Nothing Then
            Console.WriteLine("{0} has no {1} records.", machine.Name, item.ItemName)
            Return 0
        End If
        Console.WriteLine("{0} on {1}: {2} .. {3}", item.ItemName, machine.Name, r.BeginDate, r.EndDate)
        ' The filters array and the names array are parallel, so index i pairs each filter with
        ' its label.
        Dim filters() As MEvDataRecords.EEditedFilter = {MEvDataRecords.EEditedFilter.CurrentAll, MEvDataRecords.EEditedFilter.CurrentOriginal, MEvDataRecords.EEditedFilter.CurrentEdited}
        Dim names() As String = {"all", "original", "edited"}
        For i As Integer = 0 To filters.Length - 1
            Console.WriteLine("  sessions, {0}: {1}, on the first day: {2}", names(i), records.GetSessionCountForTimeSpan(item, machine, r.BeginDate, r.EndDate, filters(i)),
                              records.GetSessionCountForTimeSpan(item, machine, r.BeginDate.Date, r.BeginDate.Date.AddDays(1).AddSeconds(-1), filters(i)))
        Next

        ' This takes the first item in the whole range whose record has the SessionClose role;
        ' First throws when no such item exists.
        Dim close As MEvSessionHistoryItem = MEvSessionHistoryListViewData.GetSessionItems(item, machine, r.BeginDate, r.EndDate, MEvDataRecords.EEditedFilter.CurrentAll) _
            .First(Function(i) i.DataRecord.Value.RoleId = MEvConstants.EMEvValueRoleId.SessionClose)
        ' The new end is five minutes after the close record's timestamp, so 10:00 becomes 10:05.
        Dim dtmEnd As Date = close.DataRecord.DateTimeStamp.AddMinutes(5)
        ' The new end time is staged on the item's pending values, which SaveChanges then reads.
        close.GetUpdatedValues().SetNewTimestamp(PendingChange.EChangeId.EndTime, dtmEnd)
        Dim drNew As MEvDataRecord = Nothing
        Dim drNewStart As MEvDataRecord = Nothing
        ' The EndRecord change is stamped with ExampleUser and the current time; drNew is read
        ' below only when this returns True.
        If records.SaveChanges(MEvDataRecords.EChangeType.EndRecord, close, MEvDataRecords.EditingUserAndDate.Create(New ExampleUser, Now), drNew, drNewStart) Then
            ' close.DataRecord still holds the old timestamp and id, so this line prints the old
            ' and new values side by side.
            Console.WriteLine("Session {0}: end moved from {1} to {2} (record {3} replaced by record {4}, version {5}).",
                              drNew.SerialNumber, close.DataRecord.DateTimeStamp, drNew.DateTimeStamp, close.DataRecord.Id, drNew.Id, drNew.RecordVersion)
            Console.WriteLine("  edited sessions now: {0}", records.GetDateRange(item, machine, MEvDataRecords.EEditedFilter.CurrentEdited).SessionCount)
        Else
            Console.WriteLine("The session was not saved.")
        End If
        ' The exit code is 0 whether or not the session was saved.
        Return 0
    End Function

End Module
