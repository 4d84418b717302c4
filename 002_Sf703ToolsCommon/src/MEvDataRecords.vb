' Reads machine-event history rows from one history table over OLE DB and turns them into
' per-machine utilization totals and per-day point sets for Windows Forms charts. It also records
' edits to those rows. The chart builders read the shared filter and machine list. They choose a
' session or state path from a data item's value type, and they hand the query results to
' point-set classes that produce seven-day sets keyed to an MEvShift. Utilization totals are
' computed differently: they walk session-close rows day by day through the nested Shift class,
' which clips every span to a daily shift window and to the report window. An edit never updates a
' row in place. A copy is inserted column by column, the original is marked Replaced, and the
' current version is read back by serial number.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting

Public Class MEvDataRecords

#Region "Build data for utilization chart (all machines) and utilization by hour chart"

#Region "Build data for utilization chart (all machines) with the utilization breakdown by combined rules"

    ''' <summary>
    ''' Produces one MachineUtilizationCombined per charted machine, each holding that machine's
    ''' breakdown by category, ordered by machine name, with XValue equal to the column index.
    ''' Problems with the shared filter's data item list or its machine keys are reported through a
    ''' message box and the status item, and then Nothing is returned. A Nothing oFilter or an empty
    ''' machine list returns an empty list instead, so callers must handle both Nothing and empty.
    ''' The data items and the checked keys come from Parameters.Filter, while the charted machines
    ''' come from oFilter.
    ''' </summary>
    Friend Function GetMachineUtilizationDataCombined( _
        ByVal itemStatus As System.Windows.Forms.ToolStripItem _
        , ByVal oFilter As ChartFilter _
        , ByVal dtmUpdateTime As Date _
        , ByVal oShift As MEvShift _
    ) As List(Of MachineUtilizationCombined)
        ' Every data item in this list is handed to each machine's build, so all bars share the
        ' same items. The list comes from the shared filter, not from oFilter, so the two filters
        ' must describe the same request.
        Dim diList As List(Of MEvDataItem) = Parameters.Filter.GetEventDataItemList
        Dim ms As MachineTool
        Dim ty As MachineTool
        Dim muItem As MachineUtilizationCombined
        Dim muList As SortedList(Of String, MachineUtilizationCombined)
        Dim sbX As New StringBuilder
        ' An empty or missing item list stops the chart before any database work. The message and
        ' the status text tell the user why, and Nothing tells the caller to draw nothing.
        If diList Is Nothing OrElse diList.Count = 0 _
        Then
            sbX.AppendLine("You have not specified a set of Data Items to present.")
            sbX.AppendLine()
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing Machine Event Data Item"
            Return Nothing
        End If

        ' All selected keys are checked first, so one key that no longer resolves to a machine
        ' stops the whole chart instead of silently dropping one bar. The later lookups by the
        ' same keys rely on this check, provided both filters hold the same keys.
        For Each strItemKey As String In Parameters.Filter.MachineSelectionObjectKeyList()
            ms = MyData.MachineTools.ItemByKey(strItemKey)
            If (ms Is Nothing) _
            Then
                sbX.AppendLine("A Machine Tool Connection that you specified when you requested this chart is not defined in the ZenvoRio database.")
                sbX.AppendLine()
                sbX.AppendFormat("Machine Tool Connection id = {0}", strItemKey.ToString())
                MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
                itemStatus.Text = "Specified machine tool connection does not exist"
                Return Nothing
            End If
        Next

        '
        ' build a list of utilization items
        ' each item contains the machine tool and
        ' the summary break down
        '
        ' traverse the list of visible machine tools and
        ' add a bar for each one
        '
        muList = New SortedList(Of String, MachineUtilizationCombined)
        ' This check comes only after the shared-filter checks above. By that point those checks
        ' may already have shown a message and returned Nothing.
        If (oFilter Is Nothing) _
        Then
            Return New List(Of MachineUtilizationCombined)
        End If

        ' When machine selection is enabled and has at least one key, only the selected machines
        ' are charted; otherwise every machine in the refreshed list is. An enabled selection with
        ' no keys therefore falls into the all-machines branch.
        If (oFilter.EnabledMachineSelection _
        AndAlso (0 < oFilter.MachineSelectionObjectKeyList.Count)) _
        Then
            ' The machine list is reloaded before the lookups, so ItemByKey and the enumeration
            ' both see the current set of machines.
            MyData.MachineTools.Refresh()
            For Each strItemKey As String In oFilter.MachineSelectionObjectKeyList()
                muItem = GetMachineUtilizationRecordCombined( _
                    MyData.MachineTools.ItemByKey(strItemKey) _
                    , diList _
                    , oFilter _
                    , dtmUpdateTime _
                    , oShift _
                )
                ' A Nothing record means no point set could be built, for example when the first
                ' data item is neither a session nor a state item. That machine gets no column,
                ' and the other machines are unaffected.
                If Not (muItem Is Nothing) _
                Then
                    ' The sorted list is keyed by machine name, so two charted machines with the
                    ' same name make SortedList.Add throw an ArgumentException. Names must
                    ' therefore be unique among the charted machines.
                    muList.Add(muItem.MachineTool.Name(), muItem)
                End If
            Next
        Else
            MyData.MachineTools.Refresh()
            If (MyData.MachineTools.Count() = 0) Then
                Return New List(Of MachineUtilizationCombined)
            End If

            For Each ty In MyData.MachineTools
                muItem = GetMachineUtilizationRecordCombined( _
                    ty _
                    , diList _
                    , oFilter _
                    , dtmUpdateTime _
                    , oShift _
                )
                If Not (muItem Is Nothing) _
                Then
                    muList.Add(muItem.MachineTool.Name(), muItem)
                End If
            Next
        End If

        '
        ' fill the chart data structures with the collected data
        '
        Dim muResult As New List(Of MachineUtilizationCombined)
        ' SortedList keeps its keys ordered by the default string comparer, so ElementAt walks the
        ' machines alphabetically and the index becomes the X position. Example: machines read as
        ' Mill, Drill, Lathe get XValue 0 for Drill, 1 for Lathe and 2 for Mill.
        For iColumn As Integer = 0 To muList.Count - 1
            Dim kvp As KeyValuePair(Of String, MachineUtilizationCombined) = muList.ElementAt(iColumn)
            muItem = kvp.Value
            muItem.XValue = iColumn
            muResult.Add(muItem)
        Next

        Return muResult

    End Function
#End Region

#Region "Build data for utilization chart (all machines) without the utilization breakdown"

    ''' <summary>
    ''' Uses the same machine selection and ordering as the combined version. Each bar carries plain
    ''' totals instead (cycle count, cycle time, idle time) from GetMachineUtilizationRecord, not a
    ''' category breakdown. No data item list is checked here, because the record builder picks its
    ''' own item from the filter or from the configuration.
    ''' </summary>
    Friend Function GetMachineUtilizationDataSingle(ByVal oFilter As ChartFilter, ByVal dtmUpdateTime As Date) As List(Of MachineUtilization)
        Dim ty As MachineTool
        Dim muItem As MachineUtilization
        Dim muList As New SortedList(Of String, MachineUtilization)
        '
        ' build a list of utilization items
        ' each item contains the machine tool and
        ' the summary break down in seconds
        '
        ' traverse the list of visible machine tools and
        ' add a bar for each one
        '

        If (oFilter Is Nothing) Then
            Return New List(Of MachineUtilization)
        End If

        If (oFilter.EnabledMachineSelection _
        AndAlso (0 < oFilter.MachineSelectionObjectKeyList.Count)) _
        Then
            MyData.MachineTools.Refresh()
            For Each strItemKey As String In oFilter.MachineSelectionObjectKeyList()
                ' ItemByKey may return Nothing for a key that no longer exists. The record builder
                ' then returns Nothing and that machine is skipped, whereas the combined version
                ' rejects such keys up front.
                muItem = GetMachineUtilizationRecord(MyData.MachineTools.ItemByKey(strItemKey), oFilter, dtmUpdateTime)

                If Not (muItem Is Nothing) Then
                    ' Keyed by MachineName, which the record builder copies from the machine's
                    ' Name. As in the combined version, duplicate names make Add throw.
                    muList.Add(muItem.MachineName, muItem)
                End If
            Next
        Else
            MyData.MachineTools.Refresh()
            If (MyData.MachineTools.Count() = 0) Then
                Return New List(Of MachineUtilization)
            End If

            For Each ty In MyData.MachineTools
                muItem = GetMachineUtilizationRecord(ty, oFilter, dtmUpdateTime)
                If Not (muItem Is Nothing) Then
                    muList.Add(muItem.MachineName, muItem)
                End If
            Next
        End If
        '
        ' fill the chart data structures with the collected data
        '
        Dim muResult As New List(Of MachineUtilization)
        ' The alphabetical position becomes each bar's X value, so the columns appear in
        ' machine-name order whichever branch collected them.
        For iColumn As Integer = 0 To muList.Count - 1
            Dim kvp As KeyValuePair(Of String, MachineUtilization) = muList.ElementAt(iColumn)
            muItem = kvp.Value
            muItem.XValue = iColumn
            muResult.Add(muItem)
        Next

        Return muResult

    End Function


#End Region

#Region "Build a line of data for a single machine for a single day"
    '
    ' the range is defined by the two parameters in the ChartFilter
    '

    Private Function GetMachineUtilizationRecordCombined(ByVal oMachineTool As MachineTool _
    , ByVal diList As List(Of MEvDataItem) _
    , ByVal oFilter As ChartFilter _
    , ByVal dtmUpdateTime As Date _
    , ByVal oShift As MEvShift _
    ) As MachineUtilizationCombined
        '
        ' Get data item info and records
        '
        Dim dps7Days As Cht7DayDataPointsSet = Build7DayDataPointsSetUtilizationCombined(oMachineTool, diList, oFilter, dtmUpdateTime, oShift)
        ' No set (a data item neither session nor state): the machine gets no column.
        If dps7Days Is Nothing Then Return Nothing

        '
        ' create combined record
        '
        Dim muCombinedItem As MachineUtilizationCombined = MachineUtilizationCombined.Create(oMachineTool, dps7Days)


        ' The Debug.Print block only traces the set's series, segments and points to the debug
        ' output. It changes neither the set nor the returned record, and it expects every entry
        ' of DataPointsSet to be a Cht7DayDataPoints.
        Debug.Print("-----")
        Debug.Print(oMachineTool.Name)
        Debug.Print(String.Format("DPS series count: {0}", dps7Days.NumberOfSeries))
        Debug.Print(String.Format("DPS set count: {0}", dps7Days.DataPointsSet.Count))

        Dim i As Integer = 0
        For Each dp As ChtByDaysDataPoints In dps7Days.DataPointsSet
            Dim j As Integer
            Dim dp7 As Cht7DayDataPoints = TryCast(dp, Cht7DayDataPoints)
            i += 1
            Debug.Print(String.Format("set {0} = {1}: from {2} to {3}, count = {4}", i, dp7.ToString, dp7.BeginTime, dp7.EndTime, dp7.Points.Count))
            j = 0
            For Each p As ChtByDaysDataPoint In dp7.Points
                j += 1
                Debug.Print(String.Format("point {0}: {1} from {2} to {3}, length {4}", j, p.Category.Name, p.DisplayedStartTime, p.EndTime, p.DisplayedDuration))
            Next
        Next

        Return muCombinedItem
    End Function

#End Region

    ''' <summary>
    ''' Chooses the point-set builder from the first data item's value type, using the Utilization
    ''' style. The first item stands for the whole list. A session list is passed in full so primary
    ''' and secondary items can be merged. A state list contributes only its first item. Other value
    ''' types, and an empty list, give Nothing, which leaves that machine without a column.
    ''' </summary>
    Private Function Build7DayDataPointsSetUtilizationCombined( _
        ByVal oMachineTool As MachineTool _
        , ByVal diList As List(Of MEvDataItem) _
        , ByVal oFilter As ChartFilter _
        , ByVal dtmUpdateTime As Date _
        , ByVal oShift As MEvShift _
    ) As Cht7DayDataPointsSet
        '
        ' return null if there is no data item to process
        '
        If diList.Count = 0 Then
            Return Nothing
        End If
        '
        ' assume that all data items share the same value type
        ' identifier as it is enforced by the chart filter
        '
        Dim di As MEvDataItem = diList.FirstOrDefault
        ' Session items go to the builder that can merge several items. A state item is built on
        ' its own, so any further state items in the list are not used on this path.
        Select Case di.Properties.ValueTypeId
            Case MEvConstants.EMEvValueTypeId.Session
                Return Build7DaySessionDataPointsSet(dtmUpdateTime, diList, oMachineTool, MEvDataPoints.StyleId.Utilization, oShift)

            Case MEvConstants.EMEvValueTypeId.State
                Return Build7DayStateDataPointsSet(dtmUpdateTime, di, oMachineTool, MEvDataPoints.StyleId.Utilization, oShift)

            Case Else

                Return Nothing

        End Select
    End Function

    ''' <summary>
    ''' Computes one machine's totals from the session-close rows of one data item: cycle count, run
    ''' seconds and idle seconds inside the daily shift window across the report range. First it
    ''' picks the data item and turns the filter's date and time limits into SQL conditions. It then
    ''' fixes the report start and end, walks the rows with the Shift helper and runs one follow-up
    ''' query. If nothing was counted, it reports the whole window as idle.
    ''' </summary>
    Private Function GetMachineUtilizationRecord( _
        ByRef oMachineTool As MachineTool _
        , ByVal oFilter As ChartFilter _
        , ByVal dtmUpdateTime As Date _
    ) As MachineUtilization
        '
        ' define variables to pass operating period to query
        '
        Dim dtmStartDateTime As Date
        Dim dtmEndDateTime As Date
        '
        ' define record filtering conditions
        '
        Dim strDateRangeStartFilter As String = ""
        Dim strDateRangeEndFilter As String = ""
        '
        ' date range flags
        '
        Dim enableDateRangeStart As Boolean
        Dim enableDateRangeEnd As Boolean
        '
        ' query parts
        '
        Dim strQuery As String = ""
        Dim strWhereConditions As String = ""
        Dim strOrderSpecification As String = ""
        '
        ' totals
        '
        Dim cycleCount, cycleTime, idleTime As Integer
        '
        ' create the result object and return null if the filter is not defined
        '
        Dim mu As MachineUtilization
        ' The result object is created before the input checks. When the machine is missing it is
        ' dropped and Nothing is returned instead.
        mu = New MachineUtilization
        '
        Dim oShift As MEvDataRecords.Shift
        Dim di As MEvDataItem
        '
        ' get business object definition or return null if not available
        '
        With MyData.MachineEventHandler.DataItems
            ' The data item collection is refreshed, so the lookups below see items added since
            ' the last load.
            .Refresh()
        End With
        '
        ' filter the data to use a specific data item
        '
        di = Nothing
        ' The filter's data item takes priority. When it is disabled or does not resolve, the
        ' configured status data item is looked up by number. One of the two must give an item,
        ' because di is dereferenced when the WHERE clause is built.
        If (oFilter.EnabledEventDataItem) _
        Then
            di = oFilter.GetEventDataItemObject
        End If
        If (di Is Nothing) Then
            '
            ' get business object definition or return null if not available
            '
            di = TryCast(MyData.MachineEventHandler.DataItems.ItemByDataItemNumber(MyData.Configuration.MachineEventMonitorStatusDataItemId), MEvDataItem)
        End If
        If (oMachineTool Is Nothing) _
        Or (oFilter Is Nothing) _
        Then
            ' A missing machine gives Nothing, which makes both chart builders leave that machine
            ' out.
            Return Nothing
        End If

        With mu
            '
            ' assign the chart object name
            '
            .MachineName = oMachineTool.Name
            '
            ' setup the date range
            '
            If (oFilter.EnabledTimeSpanStartDate) _
            Then
                '
                ' check date range
                '
                enableDateRangeStart = True
                ' With a start time enabled, the bound is the start date plus that time of day;
                ' otherwise the bare start date is used. Example: start date D with start time
                ' 06:30 gives D 06:30 as both the SQL bound and the report start.
                If (oFilter.EnabledTimeSpanStartTime) Then
                    '
                    ' include time of day condition
                    '
                    dtmStartDateTime = oFilter.TimeSpanStartDate + oFilter.TimeSpanStartTime.TimeOfDay
                    ' The lower bound applies to DateTimeStamp, the moment the session closed. A
                    ' session that began before the start but closed after it is therefore still
                    ' read, and the clipping in the summing routine removes the part before the
                    ' start.
                    strDateRangeStartFilter = " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & ">=" & SQLDateTime(dtmStartDateTime)
                Else
                    '
                    ' ignore time of day
                    '
                    dtmStartDateTime = oFilter.TimeSpanStartDate
                    strDateRangeStartFilter = " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & ">=" & SQLDateOnly(dtmStartDateTime)
                End If
            End If
            If (oFilter.EnabledTimeSpanEndDate) _
            Then
                '
                ' check date range
                '
                enableDateRangeEnd = True
                If (oFilter.EnabledTimeSpanEndTime) Then
                    '
                    ' include time of day condition
                    '
                    dtmEndDateTime = oFilter.TimeSpanEndDate + oFilter.TimeSpanEndTime.TimeOfDay
                    ' The upper bound applies to IdleTimeStartTime. Any session whose idle phase
                    ' began by the end is read even if it closed later, and clipping to the report
                    ' end trims the excess.
                    strDateRangeEndFilter = " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) & "<=" & SQLDateTime(dtmEndDateTime)
                Else
                    '
                    ' ignore time of day
                    '
                    dtmEndDateTime = oFilter.TimeSpanEndDate
                    strDateRangeEndFilter = " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) & "<=" & SQLDateOnly(dtmEndDateTime)
                End If
            End If

            '
            ' set record filtering condition
            '
            strQuery = "SELECT * " _
                & " FROM " & SQLDelimit(TableName)
            ' Only session-close rows for this machine connection and this data item are summed.
            ' Each such row carries both its idle phase and its run, which is why one row is
            ' enough per cycle.
            strWhereConditions = " WHERE " _
                & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) & " = " & oMachineTool.Id _
                & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) & " = " & di.Properties.DataItemNumber _
                & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & CType(MEvConstants.EMEvValueRoleId.SessionClose, Integer) _
                & strDateRangeStartFilter _
                & strDateRangeEndFilter
            ' Rows are read in Id order, the order in which they were stored. The summing routine
            ' therefore meets sessions in sequence and can measure idle time from the previously
            ' counted row.
            strOrderSpecification = " ORDER BY " _
                & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString)

            ' drLast is shared with the summing routine by reference. It ends up as the last row
            ' that added run time, or stays Nothing when no row did, and that outcome chooses the
            ' follow-up query below.
            Dim drLast As MEvDataRecord = Nothing


            ' Both ends default to Now, so without a start date and without any matching row the
            ' report starts at Now.
            Dim startTime As Date = Now
            Dim endTime As Date = Now

            '
            ' get the start time of the first record
            ' when the report start time is not set
            '
            If enableDateRangeStart Then
                startTime = dtmStartDateTime
            Else

                ' Without a start date, the earliest stored matching row fixes the start. TOP 1
                ' with the Id ordering returns the first row written, and its idle start becomes
                ' the report start, so that first session's idle phase is counted in full.
                Dim strQuery1 As String = "SELECT TOP 1 * " _
                    & " FROM " & SQLDelimit(TableName) _
                    & strWhereConditions & strOrderSpecification

                Using oCnn1 As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))

                    oCnn1.Open()

                    Dim oCommand1 As OleDbCommand = oCnn1.CreateCommand()
                    oCommand1.CommandText = strQuery1

                    Debug.Print(oCommand1.CommandText)

                    Using oDataReader As OleDbDataReader = oCommand1.ExecuteReader()
                        Dim idr1 As Integer = 0
                        ' The loop body runs at most once because of TOP 1. If the row cannot be
                        ' read into a record, startTime keeps its Now default.
                        While oDataReader.Read
                            idr1 += 1
                            Dim drFirst As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(oDataReader, di, idr1)

                            If (Not drFirst Is Nothing) Then
                                startTime = drFirst.IdleTime.StartTime
                            End If
                        End While
                    End Using
                End Using


            End If

            '
            ' get the end time of the report
            '
            If enableDateRangeEnd Then
                endTime = dtmEndDateTime

            Else
                ' Without an end date the report runs to the update time passed in by the caller,
                ' not to the current clock.
                endTime = dtmUpdateTime
            End If

            ' The Shift object holds the first daily shift window inside the report range, and the
            ' summing routine advances it day by day. Create throws only for a Nothing filter.
            oShift = MEvDataRecords.Shift.Create(oFilter, startTime, endTime)

            ' When the first shift already starts at or after the report end there is nothing to
            ' walk. No query runs, the totals stay zero, and the whole-window fallback at the end
            ' applies.
            If Not (oShift Is Nothing OrElse oShift.ShiftStart >= oShift.ReportEnd) Then


                '
                ' query data rows and sum
                '

                Using cnnHistory As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
                    cnnHistory.Open()

                    Dim sql As String = strQuery & strWhereConditions & strOrderSpecification
                    ' The totals and drLast are passed by reference and accumulate over this call
                    ' and the follow-up call, so the second query adds to what the first one found
                    ' rather than replacing it.
                    GetMachineUtilizationRecordProcessQuery(di, cnnHistory, sql, oShift, idleTime, cycleTime, cycleCount, drLast)

                    ' If we have no records, maybe we are looking for something that is currently active.
                    ' This could be the state data item and the current value is the active value.
                    ' Once the data item changes, the first change is recorded and the start is time is recorded (default to now).

                    ' So look for just the most recent update.
                    If drLast Is Nothing Then

                        ' No row added run time, so the newest open or close row for this machine
                        ' and item is read instead, newest first by Id. With a start date, only
                        ' rows stamped at or before the start qualify, which finds a session that
                        ' was already running when the report began.
                        sql = "SELECT TOP 1 * " _
                          & " FROM " & SQLDelimit(TableName) _
                         & " WHERE " _
                         & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) & " = " & oMachineTool.Id _
                         & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) & " = " & di.Properties.DataItemNumber _
                         & " AND (" & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & CType(MEvConstants.EMEvValueRoleId.SessionOpen, Integer) _
                         & " OR" & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & CType(MEvConstants.EMEvValueRoleId.SessionClose, Integer) & ")"

                        If enableDateRangeStart Then
                            sql = sql & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & " <= " & SQLDateTime(dtmStartDateTime)
                        End If

                        sql = sql & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString) & " DESC"
                        Debug.Print(sql)

                        ' This call reuses the same shift object, which the first call may already
                        ' have advanced, and the same running totals. Only the single newest row
                        ' is read.
                        GetMachineUtilizationRecordProcessQuery(di, cnnHistory, sql, oShift, idleTime, cycleTime, cycleCount, drLast)

                    Else

                        ' A run was found, so the session-open row whose EndSerialNumber equals
                        ' the serial number of the last counted close row is read. Open rows take
                        ' the non-close path of the summing routine, measured from the row's stamp
                        ' to Now. Both phases are clipped to the shift and report windows, and
                        ' drLast's stamp is where idle begins.
                        sql = "SELECT * " _
                      & " FROM " & SQLDelimit(TableName) _
                     & " WHERE " _
                     & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) & " = " & oMachineTool.Id _
                     & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) & " = " & di.Properties.DataItemNumber _
                     & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & CType(MEvConstants.EMEvValueRoleId.SessionOpen, Integer) _
                     & " AND " & SQLDelimit(MEvDataRecord.EFieldId.EndSerialNumber.ToString) & " = " & SQLQuote(drLast.SerialNumber)
                        GetMachineUtilizationRecordProcessQuery(di, cnnHistory, sql, oShift, idleTime, cycleTime, cycleCount, drLast)

                    End If

                End Using

            End If

            '
            ' If no cycle time and no idle time, then get the idle time from the chart start
            ' to the current time.
            '
            Dim dtmWindowEnd As Date
            Dim dtmWindowStart As Date
            ' Nothing was counted, so the whole window is reported as idle. Without dates the
            ' window is the last 24 hours up to Now, which is 86400 seconds. With both dates it is
            ' their difference: 06:00 to 18:00 on the same day gives 43200 seconds.
            If (cycleTime = 0) And (idleTime = 0) Then

                If enableDateRangeEnd Then
                    dtmWindowEnd = dtmEndDateTime
                Else
                    ' This window ends at the current clock, whereas the report end above used
                    ' dtmUpdateTime.
                    dtmWindowEnd = Now
                End If

                If enableDateRangeStart Then
                    dtmWindowStart = dtmStartDateTime
                Else
                    dtmWindowStart = dtmWindowEnd.Subtract(TimeSpan.FromDays(1))
                End If

                idleTime = CInt(dtmWindowEnd.Subtract(dtmWindowStart).TotalSeconds)

            End If

            .CycleCount = cycleCount
            ' The TimeSpan constructor normalizes the seconds. Example: 5400 seconds become
            ' 1:30:00 and 90000 become 1.01:00:00.
            .CycleTime = New TimeSpan(0, 0, cycleTime)
            .IdleTime = New TimeSpan(0, 0, idleTime)

        End With
        Return mu
    End Function

    ''' <summary>
    ''' Adds one query's rows to the running totals, day by day through the shift object. For each
    ''' row, the idle span runs from the previous counted row (or the report start) to the row's run
    ''' start. The run span runs from that start to the row's stamp. Both spans are clipped to the
    ''' current shift and to the report window before their seconds are added. A row reaching past
    ''' the shift end is carried into the next day's shift. Missing inputs, a blank query or an
    ''' exhausted shift return at once.
    ''' </summary>
    Private Sub GetMachineUtilizationRecordProcessQuery( _
        ByVal di As MEvDataItem _
        , ByVal oCnn As OleDbConnection _
        , ByVal strQuery As String _
        , ByVal oShift As MEvDataRecords.Shift _
        , ByRef intIdleTime As Integer _
        , ByRef intCycleTime As Integer _
        , ByRef intCycleCount As Integer _
        , ByRef lastRecord As MEvDataRecord _
    )
        '
        ' query data rows and sum
        '
        If (di Is Nothing) _
      OrElse (oCnn Is Nothing) _
      OrElse (oShift Is Nothing) _
      OrElse (strQuery.Trim.Length = 0) _
      Then
            Exit Sub
        End If

        Debug.Print(strQuery)

        Dim oCommand As OleDbCommand
        oCommand = oCnn.CreateCommand()
        oCommand.CommandText = strQuery

        Dim lastTime As Date
        Dim startTime As Date
        Dim endTime As Date
        Dim runStart As Date
        Dim runEnd As Date
        Dim bRecordsFound As Boolean
        Dim bMoreShifts As Boolean

        ' An earlier call may already have advanced the same shift object past the report end; in
        ' that case this call reads nothing.
        bMoreShifts = (oShift.ShiftStart < oShift.ReportEnd)
        If Not bMoreShifts Then
            Exit Sub
        End If

        '
        ' start reader
        '
        Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
            '
            ' read all rows in the query result
            '
            Dim idr As Integer = 0
            While oDataReader.Read

                idr += 1
                Dim oRecord As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(oDataReader, di, idr)
                ' bRecordsFound belongs to the current row. It becomes True only when the row adds
                ' run time in at least one shift, and then the row counts as one cycle.
                bRecordsFound = False

                ' This loop handles one row across every daily shift it touches. It runs only
                ' while the current shift starts before the row's stamp, so a row stamped before
                ' the shift begins adds nothing.
                While (oShift.ShiftStart < oRecord.DateTimeStamp)

                    ' Idle time is measured from the stamp of the last row that added run time.
                    ' Rows that added no run time do not move this point, so their span becomes
                    ' part of the next counted row's idle time.
                    If lastRecord Is Nothing Then
                        lastTime = oShift.ReportStart
                    Else
                        lastTime = lastRecord.DateTimeStamp
                    End If
                    startTime = lastTime
                    ' A close row carries its own run start in ElapsedTime, so its idle span ends
                    ' there and its run begins there. Any other role is treated as a session still
                    ' open at its stamp: idle ends at the stamp and the run lasts until Now.
                    Select Case oRecord.Value.RoleId
                        Case MEvConstants.EMEvValueRoleId.SessionClose
                            endTime = oRecord.ElapsedTime.StartTime
                            runStart = oRecord.ElapsedTime.StartTime
                            runEnd = oRecord.DateTimeStamp
                        Case Else
                            endTime = oRecord.DateTimeStamp
                            runStart = oRecord.DateTimeStamp
                            runEnd = Now
                    End Select

                    '
                    ' Skip over shifts that end before the start
                    '
                    Do While (oShift.ShiftEnd < lastTime)
                        bMoreShifts = oShift.GetNextShift()
                        If Not bMoreShifts Then
                            Exit Do
                        End If
                    Loop

                    If Not bMoreShifts Then
                        Exit While
                    End If
                    '
                    ' Don't load any records for shifts after the record
                    '
                    If (oShift.ShiftStart >= oRecord.DateTimeStamp) Then
                        Exit While
                    End If

                    '
                    ' idle time
                    '
                    If (startTime < oShift.ShiftStart) _
                    OrElse (oRecord.EndSerialNumber.Length = 0 And intIdleTime = 0) Then
                        startTime = oShift.ShiftStart
                    End If
                    '
                    ' run time
                    '
                    If (runStart < oShift.ShiftStart) Then
                        runStart = oShift.ShiftStart
                    End If
                    If (startTime < oShift.ReportStart) Then
                        startTime = oShift.ReportStart
                    End If
                    If (runStart < oShift.ReportStart) Then
                        runStart = oShift.ReportStart
                    End If
                    '
                    ' If a shift spans midnight then (oShift.ReportEnd > oShift.ShiftEnd)
                    '
                    If (endTime > oShift.ShiftEnd) Then
                        endTime = oShift.ShiftEnd
                    End If
                    If (runEnd > oShift.ShiftEnd) Then
                        runEnd = oShift.ShiftEnd
                    End If
                    If (endTime > oShift.ReportEnd) Then
                        endTime = oShift.ReportEnd
                    End If
                    If (runEnd > oShift.ReportEnd) Then
                        runEnd = oShift.ReportEnd
                    End If
                    '
                    ' sum total session time
                    '
                    If (startTime < endTime) Then
                        ' A span is added only when it is still positive after clipping, and CInt
                        ' rounds fractional seconds to a whole number. Example: with a shift of
                        ' 08:00–16:00 and no earlier row, a close row stamped 10:00 with run start
                        ' 09:30 adds 5400 idle seconds (08:00 to 09:30) and 1800 run seconds.
                        intIdleTime += CInt(endTime.Subtract(startTime).TotalSeconds)
                    End If
                    If (runStart < runEnd) Then
                        intCycleTime += CInt(runEnd.Subtract(runStart).TotalSeconds)
                        ' Only a row that adds run time becomes lastRecord. That row sets the idle
                        ' start for the next row and is returned to the caller as drLast.
                        bRecordsFound = True
                        lastRecord = oRecord
                    End If

                    ' A row stamped after this shift's end may also reach into the next day's
                    ' shift, so the shift is advanced and the same row is measured again;
                    ' otherwise the row is finished. Example: with a shift of 08:00–16:00, a run
                    ' from 15:00 to 09:00 the next day adds one hour on each day but counts as one
                    ' cycle.
                    If (oShift.ShiftEnd < oRecord.DateTimeStamp) Then
                        bMoreShifts = oShift.GetNextShift()
                        If Not bMoreShifts Then
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                End While

                ' Each row counts as at most one cycle, however many shifts its run touched.
                If (bRecordsFound = True) Then
                    '
                    ' count cycles
                    '
                    intCycleCount += 1
                End If

                If Not bMoreShifts Then
                    Exit While
                End If
            End While
        End Using
    End Sub

#End Region

#Region "Build data for utilization by hour chart"

    ''' <summary>
    ''' Maps the enum to display text. A value outside the two named members is shown by its number
    ''' through the "d" format; for example, 5 gives "Undefined Type 5".
    ''' </summary>
    Private Function BuildSummaryChartTypeName(ByVal enmBuildSummaryChartType As BuildSummaryChartType) As String

        Dim strResult As String = ""

        Select Case enmBuildSummaryChartType

            Case BuildSummaryChartType.PrimaryOnly
                strResult = "Primary Only"
            Case BuildSummaryChartType.PrimaryPlusSecondary
                strResult = "Primary Plus Secondary"
            Case Else
                strResult = "Undefined Type " & enmBuildSummaryChartType.ToString("d")
        End Select

        Return strResult
    End Function

    ''' <summary>
    ''' Draws the combined utilization chart. There is one series per category, and in each series
    ''' one point per machine, placed at the machine's XValue, whose Y value is that category's
    ''' total seconds. The legend uses custom items so each category appears once, with its color
    ''' and hatch. An optional details pane receives each machine's nonzero category tooltips. The
    ''' data comes from MyData.MachineEventHandler, using the shared filter and its shift.
    ''' </summary>
    Public Function BuildUtilizationChartRun( _
        ByVal itemStatus As System.Windows.Forms.ToolStripItem _
        , ByVal itemIssue As System.Windows.Forms.ToolStripItem _
        , ByVal oC As Chart _
        , ByVal oDTP As IDetailsTextPane _
        , ByVal enmSelectedChartType As SeriesChartType _
        , ByVal dbydLastFocus As ChtByDaysDataPoint _
        , ByVal enmBuildSummaryChartType As BuildSummaryChartType _
        , ByVal dtmUpdateTime As Date _
    ) As DataPoint

        Dim dpReturn As DataPoint = Nothing

        Dim muList As List(Of MachineUtilizationCombined) = MyData.MachineEventHandler.GetMachineUtilizationDataCombined(itemStatus, Parameters.Filter, dtmUpdateTime, Parameters.Filter.GetShift)

        ' Nothing (after a validation message) and an empty list both leave the chart as it was,
        ' and Nothing is returned.
        If (muList Is Nothing) OrElse (muList.Count = 0) Then
            Return Nothing
        End If


        Dim lgid1 As LegendItem
        Dim lgii1 As Integer

        Dim s7 As Series
        Dim mup As DataPoint
        Dim ip As Integer

        Dim cdc As Cht7DayDataCategories
        Dim cs As MachineUtilizationCombined

        Dim total As Double

        Dim dps7 As Cht7DayDataPointsSet

        ' The first machine's record decides both the legend entries and the series. Every later
        ' machine's categories must carry names that were already added as series, because they
        ' are looked up by name below.
        cs = muList.FirstOrDefault
        dps7 = cs.UtilizationCombinedDataPointsSet

        ' When the first machine has no point set there is nothing to describe, so the issue item
        ' turns red and the chart is left untouched.
        If dps7 Is Nothing Then
            UpdateStatus(itemIssue, "no data to display", Color.Red)
            Return Nothing
        End If

        UpdateStatus(itemIssue, "data available to display", Color.Yellow)

        With oC

            ' Old legends and series are removed first, so a repeated run replaces the chart
            ' instead of adding to it.
            .Legends.Clear()
            .Series.Clear()


            Dim lgd As Legend = .Legends.Add("Categories")

            For Each category As Cht7DayDataCategory In dps7.Categories
                ' Custom legend items are used because every series is hidden from the legend. The
                ' items copy each category's color and hatch so they match the bars.
                lgii1 = lgd.CustomItems.Add(category.DisplayColor, category.Name)
                lgid1 = lgd.CustomItems(lgii1)
                lgid1.BackHatchStyle = category.HatchStyle

            Next

            cdc = cs.Categories

            For Each category As Cht7DayDataCategory In cdc

                '
                ' create the series
                '
                s7 = .Series.Add(category.Name)

                s7.ChartType = enmSelectedChartType
                s7.IsValueShownAsLabel = True
                s7.IsVisibleInLegend = False

            Next


            ' The details pane is optional. When one is given, its label is set and its text
            ' cleared before the per-machine lines are appended.
            If Not (oDTP Is Nothing) _
            Then
                '
                ' initialize side text area
                '
                oDTP.MyLabel.Text = "Summary Details"
                oDTP.MyRTB.Text = ""
            End If

            '
            ' traverse the list of visible machine tools and
            ' add a bar for each one
            '
            For Each cs In muList
                If Not (oDTP Is Nothing) Then
                    oDTP.MyRTB.AppendText(String.Format("Machine: {0}", cs.MachineTool.Name) & vbCrLf)
                End If


                ' Each category's series is found by name, which places this machine's value in
                ' the same stacked series as every other machine's value for that category.
                For Each category As Cht7DayDataCategory In cs.Categories

                    '
                    ' get the series
                    '
                    s7 = .Series(category.Name)

                    '
                    ' get the total time of the category
                    '
                    Dim ts As TimeSpan = cs.SeriesTimeSpan(category)
                    ' Y values are in seconds; for example, a category total of 2 hours plots as
                    ' 7200.
                    total = ts.TotalSeconds


                    '
                    ' create raw data series point
                    '
                    ip = s7.Points.AddXY(cs.XValue, total)

                    '
                    ' setup chart point properties
                    '
                    mup = s7.Points(ip)
                    ' Each point labels its X position with the machine name, so the axis shows
                    ' names instead of the numeric XValue.
                    mup.AxisLabel = cs.MachineTool.Name()

                    mup.Color = category.DisplayColor
                    mup.BackHatchStyle = category.HatchStyle
                    ' The record's default indexer supplies the tooltip text for the category, and
                    ' the same text is copied into the details pane.
                    mup.ToolTip = cs(category)
                    ' Zero-length categories keep their point, so positions stay aligned across
                    ' the series, but they show no label.
                    mup.IsValueShownAsLabel = (total <> 0)


                    If (Not oDTP Is Nothing) AndAlso (total > 0) Then
                        oDTP.MyRTB.AppendText(mup.ToolTip & vbCrLf)
                    End If

                Next

                If Not (oDTP Is Nothing) _
                Then
                    oDTP.MyRTB.AppendText(vbCrLf)
                End If
            Next

        End With

        UpdateStatus(itemStatus, "done")

        Return dpReturn

    End Function

    ''' <summary>
    ''' Draws a bar chart in which each bar is one entry of a by-days point set (a day, a machine or
    ''' a data item) and each stacked segment is one point. Segment heights are durations stored as
    ''' OLE Automation dates, so the Y axis reads as HH:mm:ss. Points go to series by their position
    ''' within a bar, categories set the segment colors, and the legend lists only categories that
    ''' received a point. The chart point matching dbydLastFocus is returned so the caller can
    ''' restore the selection.
    ''' </summary>
    Public Function BuildByDaysChartRun( _
        ByVal itemStatus As System.Windows.Forms.ToolStripItem _
        , ByVal itemIssue As System.Windows.Forms.ToolStripItem _
        , ByVal oC As Chart _
        , ByVal enmSelectedChartType As SeriesChartType _
        , ByVal dbydLastFocus As ChtByDaysDataPoint _
        , ByVal enmTypeId As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId _
        , ByVal dtmUpdateTime As Date _
        , ByVal rtbSummary As RichTextBox _
        , ByVal oShift As MEvShift _
    ) As DataPoint
        '
        ' build the data so that it is usable to generate the chart
        '
        Dim dbyd As ChtByDaysDataPoints
        Dim dpsResult As DataPoint = Nothing

        Dim dps As ChtByDaysDataPointsSet

        ' The set is built according to the chart type. Types without a builder give Nothing, and
        ' the issue item then shows that there is no data.
        dps = BuildByDaysDataPointsSet(itemIssue, enmTypeId, dtmUpdateTime, oShift)

        If (dps Is Nothing) Then
            UpdateStatus(itemIssue, "no data to display", Color.Red)
            Return dpsResult
        End If
        UpdateStatus(itemIssue, "data available to display", Color.Yellow)


        ' The chart must already have at least one chart area; the first one receives the axis and
        ' cursor settings below.
        Dim ca As ChartArea = oC.ChartAreas(0)
        '
        ' prepare the chart for contents initialization
        '
        With oC
            .Series.Clear()
            .Legends.Clear()

        End With
        '
        ' define data series and scrollbar
        '
        ' Scroll bar
        With ca.AxisX.ScrollBar
            ' The X axis scroll bar sits inside the plot area and has all of its buttons, for sets
            ' with more bars than fit.
            .Size = 10.0 ' size in pixels
            .ButtonStyle = ScrollBarButtonStyles.All
            .IsPositionedInside = True
        End With
        With ca.AxisX
            .LabelAutoFitStyle = LabelAutoFitStyles.WordWrap _
    Or LabelAutoFitStyles.IncreaseFont _
    Or LabelAutoFitStyles.DecreaseFont _
    Or LabelAutoFitStyles.StaggeredLabels
            .Interval = 1.0
            .IsLabelAutoFit = True
        End With
        ' The Y axis holds durations as fractions of a day. Labels format them as HH:mm:ss,
        ' zooming stops at 10-minute views, and a small scroll moves the view by one minute.
        With ca.AxisY
            .LabelStyle.Format = "HH:mm:ss"
            .ScaleView.Zoomable = True
            .ScrollBar.IsPositionedInside = False
            .IntervalType = DateTimeIntervalType.Hours
            .ScaleView.MinSize = 10
            .ScaleView.MinSizeType = DateTimeIntervalType.Minutes
            .ScaleView.SmallScrollSize = 1.0
            .ScaleView.SmallScrollSizeType = DateTimeIntervalType.Minutes
            ' A maximum of 1.05 days is one day plus 72 minutes, which leaves room above a bar
            ' that fills a whole day.
            .Maximum = 1.05
        End With
        ' The Y cursor lets the user select a range to zoom into, in minute steps.
        With ca.CursorY
            .AutoScroll = True
            .IsUserEnabled = True
            .IsUserSelectionEnabled = True
            .IntervalType = DateTimeIntervalType.Minutes
            Debug.Print("CursorY.Interval = " & .Interval)
        End With

        ' Whatever the Select chooses, the assignment after it leaves HideWhenHasNoPoints True for
        ' every category. Together with HasPoints, set below, this means the legend at the end
        ' lists only the categories that received a point.
        For Each dc As Cht7DayDataCategory In dps.Categories
            Dim PSSeriesType As MEvDataPoints.ESeriesCategory = dc.SessionSeriesCategoryId

            Select Case PSSeriesType
                Case MEvDataPoints.ESeriesCategory.Primary, MEvDataPoints.ESeriesCategory.Secondary
                    Select Case enmTypeId
                        Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine, ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysDetailsOneMachine, ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine
                            dc.HideWhenHasNoPoints = True
                        Case Else
                            dc.HideWhenHasNoPoints = False
                    End Select
                Case Else
                    dc.HideWhenHasNoPoints = False
            End Select
            dc.HideWhenHasNoPoints = True
        Next


        '
        ' create the series for each data point
        '
        Dim dba As ChtMachineDaySummaryText = Nothing
        ' mach and dba persist across bars. A Machine bar sets them, and the points of every later
        ' bar save that same summary text.
        Dim mach As MachineTool = Nothing
        Dim s As Series

        '
        ' traverse the list of visible machine tools and
        ' add a bar for each one
        '
        For Each dbyd In dps.DataPointsSet

            Dim colPoints As ReadOnlyCollection(Of ChtByDaysDataPoint) = dbyd.Points
            Dim ii As Integer = 0
            ' BarIdentifier is the X value of every point in this bar and, when it is a string,
            ' also the axis label.
            Dim xValue As Object = dbyd.BarIdentifier
            Select Case enmTypeId
                ' For the details types, a bar identified by machine supplies the machine and its
                ' summary text. Only the one-day details chart writes that text into the summary
                ' box here.
                Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine, ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysDetailsOneMachine

                    Dim dbym As ChtMachineDayDataPoints = TryCast(dbyd, ChtMachineDayDataPoints)

                    If Not (dbym Is Nothing) _
                       Then

                        Select Case dbym.BarIdentifierTypeId

                            Case ChtMachineDayDataPoints.EBarIdentifierTypeId.Machine
                                mach = dbym.MachineTool
                                dba = dbym.GetSummaryText()

                                Select Case enmTypeId
                                    Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine
                                        rtbSummary.Text = dba.SB.ToString()
                                    Case Else
                                End Select


                        End Select

                    End If

            End Select

            ' Hidden bars still update the machine summary above but add no points, so they shift
            ' no series positions.
            If Not (dbyd.IsBarVisible) _
            Then
                Continue For
            End If

            '
            ' for each point create a series
            '
            For Each dbydp As ChtByDaysDataPoint In colPoints
                ' Each point keeps the summary text of the latest machine bar, or Nothing when no
                ' machine bar has appeared yet.
                dbydp.SaveDaySummaryText(dba)

                '
                ' find the series that corresponds to the data point
                ' by calculating it's ordinal position in the list
                ' traverse the list until it is found
                '


                While (oC.Series.Count() <= ii)
                    ' Series are positional: the n-th point of every bar goes to the series named
                    ' n, which is created when first needed. Example: bars with 3 and 5 points
                    ' produce series 0 to 4, and series 3 and 4 hold points only for the second
                    ' bar. The day builders pad bars with empty points so these positions line up.
                    s = oC.Series.Add(ii.ToString())
                    If Not (s Is Nothing) Then
                        s.ChartType = enmSelectedChartType
                        s.YValueType = ChartValueType.Time
                        s.IsVisibleInLegend = False
                    End If
                End While
                s = oC.Series(ii)
                '
                ' store the details and only do this when
                ' the data point is actually shown in the chart
                '

                Dim datTime As Date = Date.FromOADate(dbydp.DisplayedDuration.TotalDays)

                ' The whole DisplayedDuration, days included, so that a full day plots as one
                ' day (the axis runs to 1.05 days) instead of 0.
                Dim ipp As Integer = s.Points.AddXY(dbyd.BarIdentifier, datTime)
                ' The chart point and the source point refer to each other through Tag and
                ' ChartingDataPoint. This lets a chart point lead back to its source point and
                ' lets focus be restored on a later run.
                Dim dbypr As DataPoint = s.Points(ipp)
                dbypr.Tag = dbydp

                ' String identifiers become axis labels; other identifier types are plotted by
                ' value without a label.
                If TypeOf dbyd.BarIdentifier Is String Then
                    dbypr.AxisLabel = dbyd.BarIdentifier.ToString
                End If

                dbydp.ChartingDataPoint = dbypr
                dbypr.Color = dbydp.Category.DisplayColor
                dbypr.BackHatchStyle = dbydp.Category.HatchStyle
                ' Marking the set's matching category as having points is what lets the legend
                ' below include it.
                Dim cat As Cht7DayDataCategory = dps.Categories.FindMatch(dbydp.Category)
                If Not (cat Is Nothing) _
                Then
                    cat.HasPoints = True
                End If


                ' Tooltips start with the actual duration as HH:mm:ss, built from the hour, minute
                ' and second parts only, so a 26-hour duration reads 02:00:00. A combined category
                ' then lists each base category, with + after consolidated ones, e.g. 01:15:00
                ' [Run = Setup, Cut+]. Any other category shows its own name, with a single + when
                ' any base point is consolidated, e.g. 00:20:00 [Idle+].
                Dim sb As New StringBuilder
                Select Case dbydp.Category.SessionSeriesCategoryId
                    Case MEvDataPoints.ESeriesCategory.Combined
                        sb.Append(TimeSerial(dbydp.ActualDuration.Hours, dbydp.ActualDuration.Minutes, dbydp.ActualDuration.Seconds).ToString("HH:mm:ss") & " [" & dbydp.Category.Name & " = ")
                        Dim iii As Integer = 0
                        For Each ddp As ChtDataPoint In dbydp.BaseDataPoints.Points
                            If iii > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(ddp.Category.Name)
                            If ddp.IsConsolidated Then
                                sb.Append("+")
                            End If
                            iii += 1
                        Next
                        sb.Append("]")
                        dbypr.ToolTip = sb.ToString()

                    Case Else
                        sb.Append(TimeSerial(dbydp.ActualDuration.Hours, dbydp.ActualDuration.Minutes, dbydp.ActualDuration.Seconds).ToString("HH:mm:ss"))
                        sb.Append(" [" & dbydp.Category.Name)
                        For Each ddp As ChtDataPoint In dbydp.BaseDataPoints.Points
                            If (ddp.IsConsolidated) _
                            Then
                                sb.Append("+")
                                Exit For
                            End If
                        Next
                        sb.Append("]")
                        dbypr.ToolTip = sb.ToString()
                End Select
                ii += 1

                ' Equals decides which new chart point corresponds to the previously focused
                ' point. If none matches, Nothing is returned.
                If (dbydp.Equals(dbydLastFocus)) Then
                    dpsResult = dbypr
                End If
            Next

        Next

        '
        ' the series are now set. Display the summary for the selected bar or for the first bar showing all
        ' summaries by provider.
        '
        Select Case enmTypeId
            ' For the seven-day single-machine chart, the summary text comes from the whole set
            ' rather than from a single bar.
            Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine
                dba = dps.GetSummaryText(mach)
                rtbSummary.Text = dba.SB.ToString()
            Case Else
        End Select

        '
        ' define the legend here and add the entire set of categories
        ' La legende doit afficher toutes les categories
        '
        Dim lgd As Legend = oC.Legends.Add("Categories")
        Dim lgii As Integer
        Dim lgid As LegendItem
        For Each category As Cht7DayDataCategory In dps.Categories
            ' ensure that solid area is always present
            If Not category.HideWhenHasNoPoints Or category.HasPoints Then
                lgii = lgd.CustomItems.Add(category.DisplayColor, category.Name)
                lgid = lgd.CustomItems(lgii)
                lgid.BackHatchStyle = category.HatchStyle
            End If
        Next

        UpdateStatus(itemStatus, "done")
        Return dpsResult
    End Function

#Region "Build machine activity by days data points set"

    ''' <summary>
    ''' Selects the set builder by chart type. Any type not listed, including
    ''' By7DaysDetailsOneMachine, returns Nothing.
    ''' </summary>
    Private Function BuildByDaysDataPointsSet( _
        ByVal itemStatus As System.Windows.Forms.ToolStripItem _
        , ByVal enmTypeId As ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId _
        , ByVal dtmUpdateTime As Date _
        , ByVal oShift As MEvShift _
    ) As ChtByDaysDataPointsSet
        Select Case enmTypeId
            Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By7DaysOneMachine
                Return Build7DayDataPointsSet(itemStatus, dtmUpdateTime, oShift)
            Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DaySummaryNMachines
                Return BuildMachineDaySummaryDataPointsSet(itemStatus, dtmUpdateTime, oShift)

            Case ChtByDaysDataPointsSet.EChtByDaysDataPointsSetTypeId.By1DayDetailsOneMachine
                Return BuildMachineDayDetailsDataPointsSet(itemStatus, dtmUpdateTime, oShift)
        End Select
        Return Nothing
    End Function


#Region "Build machine summary by day, for all machines"

    ''' <summary>
    ''' Requires at least one selected machine; otherwise the user is told, the status item is set
    ''' and Nothing is returned. The machines that GetSelection returns are then charted as one bar
    ''' each.
    ''' </summary>
    Private Function BuildMachineDaySummaryDataPointsSet(ByVal itemStatus As System.Windows.Forms.ToolStripItem, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As ChtMachineDayDataPointsSet

        Dim sbX As New StringBuilder
        Dim machineSelection As List(Of MachineTool) = MyData.MachineTools.GetSelection(Parameters.Filter.MachineSelectionObjectKeyList)
        If machineSelection Is Nothing OrElse machineSelection.Count < 1 Then
            sbX.AppendLine("You did not specify any machine tool connection. Displaying this chart requires specifying at least one machine tool connection.")
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing machine tool connection specification"
            Return Nothing
        End If
        Return BuildMachineDaySummaryDataPointsSet(itemStatus, machineSelection, dtmUpdateTime, oShift)

    End Function

    ''' <summary>
    ''' Builds one bar per machine for one day. Each machine gets a set with the OneDay style, the
    ''' first set that is not Nothing seeds the ChtMachineDayDataPointsSet, and every set is added
    ''' as a Machine bar. Finally, each bar is padded with empty points up to the longest bar's
    ''' count, so the positional series in the chart line up.
    ''' </summary>
    Private Function BuildMachineDaySummaryDataPointsSet(ByVal itemStatus As System.Windows.Forms.ToolStripItem, ByVal machineSelection As List(Of MachineTool), ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As ChtMachineDayDataPointsSet

        Dim sbX As New StringBuilder
        ' di decides between the session and state paths, and diList supplies the items merged on
        ' the session path; both come from the shared filter.
        Dim di As MEvDataItem = Parameters.Filter.GetEventDataItemObject
        Dim diList As List(Of MEvDataItem) = Parameters.Filter.GetEventDataItemList
        Dim dps As ChtMachineDayDataPointsSet = Nothing

        If (di Is Nothing) Then
            sbX.AppendLine("The Machine Event Data Item that you specified when you requested this chart is not defined in the ZenvoRio database.")
            sbX.AppendLine()
            sbX.AppendFormat("Data Item id = {0}", Parameters.Filter.EventDataItemObjectKey().ToString())
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing Machine Event Data Item"
            Return Nothing
        End If

        For Each mch As MachineTool In machineSelection

            Dim dps7 As Cht7DayDataPointsSet = Build7DayDataPointsSet(dtmUpdateTime, diList, di, mch, MEvDataPoints.StyleId.OneDay, oShift)
            ' Machines without a set are left out. The result set is created from the first
            ' machine that has one, so its categories come from that machine.
            If dps7 IsNot Nothing Then

                If (dps Is Nothing) Then
                    dps = ChtMachineDayDataPointsSet.Create(dps7)
                End If

                dps.CreateAndAdd(mch, dps7, Nothing, ChtMachineDayDataPoints.EBarIdentifierTypeId.Machine)

            End If
        Next

        ' No machine gave a set (a data item neither session nor state): nothing to chart.
        If dps Is Nothing Then Return Nothing
        ' The first pass finds the largest point count over all bars; the second adds empty points
        ' to the shorter machine bars. Example: counts of 4, 7 and 5 give 7, so the first bar
        ' gains 3 empty points and the third gains 2.
        Dim nc As Integer = 0
        For Each dbyd As ChtByDaysDataPoints In dps.DataPointsSet
            Dim nr As Integer = dbyd.Points.Count
            If nc < nr Then
                nc = nr
            End If
        Next

        For Each dbyd As ChtByDaysDataPoints In dps.DataPointsSet
            If dbyd IsNot Nothing Then
                Dim dbym As ChtMachineDayDataPoints = TryCast(dbyd, ChtMachineDayDataPoints)
                If dbym IsNot Nothing Then
                    Do While dbym.Points.Count < nc
                        dbym.AddEmpty()
                    Loop
                End If
            End If
        Next

        Return dps

    End Function

#End Region

#Region "Build machine details by day, for one machine, for one data item"

    ''' <summary>
    ''' Only the first selected machine is used; further selections have no effect on the details
    ''' chart.
    ''' </summary>
    Private Function BuildMachineDayDetailsDataPointsSet(ByVal itemStatus As System.Windows.Forms.ToolStripItem, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As ChtMachineDayDataPointsSet

        Dim sbX As New StringBuilder
        Dim machineSelection As List(Of MachineTool) = MyData.MachineTools.GetSelection(Parameters.Filter.MachineSelectionObjectKeyList)
        If machineSelection Is Nothing OrElse machineSelection.Count < 1 Then
            sbX.AppendLine("You did not specify any machine tool connection. Displaying this chart requires specifying at least one machine tool connection.")
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing machine tool connection specification"
            Return Nothing
        End If
        Dim machine As MachineTool = machineSelection.First
        Return BuildMachineDayDetailsDataPointsSet(itemStatus, machine, dtmUpdateTime, oShift)

    End Function

    ''' <summary>
    ''' Builds a one-day details set for one machine. The first bar holds all data items together,
    ''' and then each data item gets a bar of its own, tagged as a DataItem bar. Bars are padded to
    ''' equal point counts, as in the summary builder. Nothing is returned when the data item is
    ''' missing or when the combined set cannot be built.
    ''' </summary>
    Private Function BuildMachineDayDetailsDataPointsSet(ByVal itemStatus As System.Windows.Forms.ToolStripItem, ByVal machine As MachineTool, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As ChtMachineDayDataPointsSet

        Dim sbX As New StringBuilder
        Dim di As MEvDataItem = Parameters.Filter.GetEventDataItemObject
        Dim diList As List(Of MEvDataItem) = Parameters.Filter.GetEventDataItemList
        Dim dps As ChtMachineDayDataPointsSet = Nothing

        If (di Is Nothing) Then
            sbX.AppendLine("The Machine Event Data Item that you specified when you requested this chart is not defined in the ZenvoRio database.")
            sbX.AppendLine()
            sbX.AppendFormat("Data Item id = {0}", Parameters.Filter.EventDataItemObjectKey().ToString())
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing Machine Event Data Item"
            Return Nothing
        End If

        Dim dps7 As Cht7DayDataPointsSet = Build7DayDataPointsSet(dtmUpdateTime, diList, di, machine, MEvDataPoints.StyleId.OneDay, oShift)
        If dps7 IsNot Nothing Then

            If (dps Is Nothing) Then
                dps = ChtMachineDayDataPointsSet.Create(dps7)
            End If

            dps.CreateAndAdd(machine, dps7, Nothing, ChtMachineDayDataPoints.EBarIdentifierTypeId.Machine)

            If Not (diList Is Nothing) Then
                'Create one data point consisting only of that data item and add it to the data point set
                Dim i As MEvDataItem
                Dim tDiList As List(Of MEvDataItem)
                For Each i In diList
                    tDiList = New List(Of MEvDataItem)
                    tDiList.Add(i)
                    ' Each item is built alone, through its own value type. The set may be Nothing
                    ' for an item that is neither session nor state, and it is passed to
                    ' CreateAndAdd as it is.
                    dps7 = Build7DayDataPointsSet(dtmUpdateTime, tDiList, i, machine, MEvDataPoints.StyleId.OneDay, oShift)

                    dps.CreateAndAdd(machine, dps7, i, ChtMachineDayDataPoints.EBarIdentifierTypeId.DataItem)

                Next
            End If


        End If

        If dps Is Nothing Then Return Nothing
        ' Uses the same padding as the summary builder, so the positional series see the same
        ' number of points in each bar.
        Dim nc As Integer = 0
        For Each dbyd As ChtByDaysDataPoints In dps.DataPointsSet
            Dim nr As Integer = dbyd.Points.Count
            If nc < nr Then
                nc = nr
            End If
        Next

        For Each dbyd As ChtByDaysDataPoints In dps.DataPointsSet
            If dbyd IsNot Nothing Then
                Dim dbym As ChtMachineDayDataPoints = TryCast(dbyd, ChtMachineDayDataPoints)
                If dbym IsNot Nothing Then
                    Do While dbym.Points.Count < nc
                        dbym.AddEmpty()
                    Loop
                End If
            End If
        Next

        Return dps

    End Function

#End Region

#Region "Build machine activity by 7 days data points set"

    ''' <summary>
    ''' Builds a seven-day set for one machine. The data item must resolve, the shared filter must
    ''' list at least one machine key, and the first key must resolve to a machine. Any failure is
    ''' explained in a message box and in the status item, and Nothing is returned. Only the first
    ''' key is used.
    ''' </summary>
    Private Function Build7DayDataPointsSet(ByVal itemStatus As System.Windows.Forms.ToolStripItem, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        Dim di As MEvDataItem = Parameters.Filter.GetEventDataItemObject
        Dim diList As List(Of MEvDataItem) = Parameters.Filter.GetEventDataItemList
        Dim sbX As New StringBuilder
        Dim mch As MachineTool = Nothing
        If (di Is Nothing) Then
            sbX.AppendLine("The Machine Event Data Item that you specified when you requested this chart is not defined in the ZenvoRio database.")
            sbX.AppendLine()
            sbX.AppendFormat("Data Item id = {0}", Parameters.Filter.EventDataItemObjectKey().ToString())
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing Machine Event Data Item"
            Return Nothing
        End If
        Dim listOfIds As List(Of String) = Parameters.Filter.MachineSelectionObjectKeyList()
        If listOfIds.Count = 0 Then
            sbX.AppendLine("You did not specify a machine tool connection. Displaying this chart requires specifying a machine tool connection.")
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Missing machine tool connection specification"
            Return Nothing
        End If
        mch = MyData.MachineTools.ItemByKey(listOfIds(0))
        If (mch Is Nothing) Then
            sbX.AppendLine("The Machine Tool Connection that you specified when you requested this chart is not defined in the ZenvoRio database.")
            sbX.AppendLine()
            sbX.AppendFormat("Machine Tool Connection id = {0}", listOfIds.Item(0).ToString())
            MsgBox(sbX.ToString(), MsgBoxStyle.OkOnly, "Cannot Display Chart")
            itemStatus.Text = "Specified machine tool connection does not exist"
            Return Nothing
        End If

        listOfIds = Nothing

        Return Build7DayDataPointsSet(dtmUpdateTime, diList, di, mch, MEvDataPoints.StyleId.SevenDay, oShift)

    End Function

    ''' <summary>
    ''' Chooses the builder from oEDI's value type. The session path takes the whole list for
    ''' primary and secondary merging, while the state path takes only oEDI. Other value types give
    ''' Nothing.
    ''' </summary>
    Private Function Build7DayDataPointsSet(ByVal dtmUpdateTime As Date, ByVal diList As List(Of MEvDataItem), ByVal oEDI As MEvDataItem, ByVal machFilter As MachineTool, ByVal enmStyleId As MEvDataPoints.StyleId, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        Select Case oEDI.Properties.ValueTypeId
            Case MEvConstants.EMEvValueTypeId.Session
                Return Build7DaySessionDataPointsSet(dtmUpdateTime, diList, machFilter, enmStyleId, oShift)

            Case MEvConstants.EMEvValueTypeId.State
                Return Build7DayStateDataPointsSet(dtmUpdateTime, oEDI, machFilter, enmStyleId, oShift)

            Case Else

                Return Nothing

        End Select
    End Function

    ''' <summary>
    ''' With more than one item, one set is built per item and the sets are merged; otherwise the
    ''' first item is used alone.
    ''' </summary>
    Private Function Build7DaySessionDataPointsSet(ByVal dtmUpdateTime As Date, ByVal diList As List(Of MEvDataItem), ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        If (diList.Count > 1) Then
            Return Build7DaySessionDataPointsSetPrimaryAndSecondary(dtmUpdateTime, diList, mt, styleId, oShift)

        Else
            Return Build7DaySessionDataPointsSetPrimaryOnly(dtmUpdateTime, diList.FirstOrDefault, mt, styleId, oShift)
        End If
    End Function

#Region "Build 7 day session data points set - primary data item only"

    Private Function Build7DaySessionDataPointsSetPrimaryOnly(ByVal dtmUpdateTime As Date, ByVal edi As MEvDataItem, ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        ' A Nothing point collection passes straight through as Nothing; otherwise the collection
        ' becomes the seven-day set for the update time.
        Dim dpm As MEvSessionDataPoints = Build7DaySessionGetDataPointsPrimaryOnly(edi, mt, styleId, dtmUpdateTime, oShift)
        If dpm Is Nothing Then Return Nothing
        Return dpm.Make7DayDataPointsSet(dtmUpdateTime)

    End Function

#End Region

#Region "Build 7 day session data points set - primary and secondary data items"

    Private Function Build7DaySessionDataPointsSetPrimaryAndSecondary(ByVal dtmUpdateTime As Date, ByVal diList As List(Of MEvDataItem), ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        Dim dpm As MEvSessionDataPoints = Build7DaySessionGetDataPointsPrimaryAndSecondary(diList, mt, styleId, dtmUpdateTime, oShift)
        If dpm Is Nothing Then Return Nothing
        Return dpm.Make7DayDataPointsSet(dtmUpdateTime)

    End Function

#End Region

#Region "Get the dataset of data points (7 days) for a given data item (session type) and machine"

    ''' <summary>
    ''' Reads one session item's points for one machine over the window that the points object
    ''' defines. It first reads every close row overlapping the window. If there are none, it takes
    ''' the newest open row starting before the window end, keeping it only when no close row
    ''' follows it. If there are some, but the last session closed before the window end, the first
    ''' open row after that session is added as the one in progress.
    ''' </summary>
    Private Function Build7DaySessionGetDataPointsPrimaryOnly(ByVal edi As MEvDataItem, ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As MEvSessionDataPoints

        ' The points object is created first because its StartDate and EndDate, derived from the
        ' style and the update time, bound every query below.
        Dim dbdpsDayBreakDown As MEvSessionDataPoints = MEvSessionDataPoints.Create(styleId, dtmUpdateTime)
        Dim strQuery As String
        Dim strWhereFirstHalfZero As String = "SELECT * FROM " & SQLDelimit(TableName) _
                            & vbCrLf & " WHERE " & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
                            & " = " & mt.Id _
                            & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
                            & " = " & edi.Properties.DataItemNumber

        ' Overlap test for completed sessions: the idle phase began by the window end, and the
        ' close stamp is at or after the window start. Example: for a window starting at 00:00 on
        ' day 1, a session idle from 22:00 on day 0 that closed at 01:00 on day 1 is read.
        strQuery = strWhereFirstHalfZero _
                                        & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                        & " = " & CType(MEvConstants.EMEvValueRoleId.SessionClose, Integer) _
                                        & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) _
                                        & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                                        & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                        & " >= " & SQLDateTime(dbdpsDayBreakDown.StartDate) _
                                        & vbCrLf & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString)

        Debug.Print("-----Completed records: " & vbCrLf & strQuery)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))

            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery

            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                Dim dp As MEvSessionDataPoint
                '
                '   Try to fetch all the completed sessions with a session start in the required time span
                '
                Dim idr As Integer = 0
                While (oReader.Read)
                    idr += 1
                    ' FetchSessionDataPoint creates an uncategorized point from the row and the
                    ' shift. Points without an idle start are dropped, and each kept point also
                    ' updates the data item's record of having data.
                    dp = FetchSessionDataPoint(oReader, edi, oShift, idr)
                    If (dp IsNot Nothing) AndAlso (dp.HasIdleStart) Then
                        dbdpsDayBreakDown.Add(dp)
                        edi.UpdateHasDataPoints(dp)

                    End If
                End While
            End Using

            '
            '   If none, try to get any uncompleted session with a session start in the requested time span
            '   If that exists, get all the completed sessions with a session end within the required time
            '   span but a session start before it.
            '

            If dbdpsDayBreakDown.Items.Count = 0 Then
                Dim lastSessionStart As MEvSessionDataPoint = Nothing
                Dim firstSessionEnd As MEvSessionDataPoint = Nothing

                ' First fallback: the newest open row whose idle phase began by the window end,
                ' read first by descending stamp.
                strQuery = strWhereFirstHalfZero _
                             & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                                        & " = " & CType(MEvConstants.EMEvValueRoleId.SessionOpen, Integer) _
                             & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) _
                                                        & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                             & vbCrLf & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & " DESC"

                '
                '
                Debug.Print("-----No completed sessions in time frame; get last uncompleted session... " & vbCrLf & strQuery)
                '
                oCommand.CommandText = strQuery
                '
                Using oNR As OleDbDataReader = oCommand.ExecuteReader()
                    Dim inr As Integer = 0
                    While (oNR.Read)
                        inr += 1
                        lastSessionStart = FetchSessionDataPoint(oNR, edi, oShift, inr)
                        ' Only the first row of the descending order, the newest one, is needed.
                        Exit While
                    End While
                End Using
                If (Not lastSessionStart Is Nothing) Then

                    ' A close row stamped at or after that open row's session start means the
                    ' session has ended. Only when no such row exists is the open session added,
                    ' as the one still running.
                    strQuery = strWhereFirstHalfZero _
                                 & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                                            & " = " & CType(MEvConstants.EMEvValueRoleId.SessionClose, Integer) _
                                 & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                                            & " >= " & SQLDateTime(lastSessionStart.SessionStart) _
                                 & vbCrLf & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & " DESC"

                    '
                    '
                    Debug.Print("-----No completed sessions in time frame; get last uncompleted session... that isn't followed by a completed session " & vbCrLf & strQuery)

                    oCommand.CommandText = strQuery
                    '
                    Using rdrNextAfterLastSessionStart As OleDbDataReader = oCommand.ExecuteReader()
                        Dim isss1 As Integer = 0
                        While (rdrNextAfterLastSessionStart.Read)
                            isss1 += 1
                            firstSessionEnd = FetchSessionDataPoint(rdrNextAfterLastSessionStart, edi, oShift, isss1)
                            Exit While
                        End While
                        If (firstSessionEnd Is Nothing) Then

                            dbdpsDayBreakDown.Add(lastSessionStart)
                            edi.UpdateHasDataPoints(lastSessionStart)

                        End If
                    End Using
                End If
            Else
                'Check last session; if there is a gap in the timeline between the last session end and the
                'end of the date span, look for another session start in this gap.
                Dim dbydpLast As MEvSessionDataPoint = dbdpsDayBreakDown.Items.Last
                ' The second fallback applies only when the last completed session ended before
                ' the window end, leaving a gap at the end of the timeline.
                If (dbydpLast.HasSessionEnd) And (dbydpLast.SessionEnd < dbdpsDayBreakDown.EndDate) Then

                    ' Looks for an open row whose idle phase starts between the last session end
                    ' and the window end and whose stamp is not before the last row's stamp.
                    ' Ascending order puts the earliest first, and only that row is added.
                    strQuery = strWhereFirstHalfZero _
                                                            & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                                                                        & " = " & CType(MEvConstants.EMEvValueRoleId.SessionOpen, Integer) _
                                                            & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) _
                                                                                        & " >= " & SQLDateTime(dbydpLast.SessionEnd) _
                                                            & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.IdleTimeStartTime.ToString) _
                                                            & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                                                            & vbCrLf & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                                                                        & " >= " & SQLDateTime(dbydpLast.EvDataRecord.DateTimeStamp) _
                                                    & vbCrLf & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString)
                    '
                    '
                    Debug.Print("-----Completed sessions end early, get next uncompleted session within time frame " & vbCrLf & strQuery)
                    '
                    oCommand.CommandText = strQuery
                    '
                    Using oRDRs As OleDbDataReader = oCommand.ExecuteReader()
                        Dim isss As Integer = 0
                        While (oRDRs.Read)
                            isss += 1
                            Dim dbydpNext As MEvSessionDataPoint = FetchSessionDataPoint(oRDRs, edi, oShift, isss)
                            If Not (dbydpNext Is Nothing) Then
                                dbdpsDayBreakDown.Add(dbydpNext)
                                edi.UpdateHasDataPoints(dbydpNext)
                            End If
                            Exit While
                        End While
                    End Using

                End If

            End If

        End Using
        '
        Return dbdpsDayBreakDown

    End Function

    ''' <summary>
    ''' Builds each item's points with the primary-only reader and merges them in list order. The
    ''' first item's points are the base, and each later item is merged into the running result. An
    ''' empty list gives Nothing.
    ''' </summary>
    Private Function Build7DaySessionGetDataPointsPrimaryAndSecondary(ByVal diList As List(Of MEvDataItem), ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As MEvSessionDataPoints

        Dim dps As MEvSessionDataPoints = Nothing
        For Each edi As MEvDataItem In diList
            Dim dpm As MEvSessionDataPoints = Build7DaySessionGetDataPointsPrimaryOnly(edi, mt, styleId, dtmUpdateTime, oShift)
            If (dps Is Nothing) Then
                dps = dpm
            Else
                dps = dps.Merge(dpm, dtmUpdateTime)
            End If
        Next
        Return dps

    End Function

    ''' <summary>
    ''' recordNumber is the 1-based position of the row within its reader and is passed through to
    ''' the record reader. The point is created uncategorized and tied to the shift.
    ''' </summary>
    Private Function FetchSessionDataPoint(ByVal oReader As OleDbDataReader, ByVal di As MEvDataItem, ByVal oShift As MEvShift, ByVal recordNumber As Integer) As MEvSessionDataPoint

        Dim dr As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(oReader, di, recordNumber)
        Return MEvSessionDataPoint.CreateUncategorized(dr, oShift)

    End Function

#End Region

#End Region

#End Region

#Region "Build 7 day state data points set"

    ''' <summary>
    ''' Same shape as the session path: read the state points, return Nothing if there are none, and
    ''' otherwise build the seven-day set.
    ''' </summary>
    Private Function Build7DayStateDataPointsSet(ByVal dtmUpdateTime As Date, ByVal edi As MEvDataItem, ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal oShift As MEvShift) As Cht7DayDataPointsSet

        Dim dpm As MEvStateDataPoints = Build7DayStateGetDataPoints(edi, mt, styleId, dtmUpdateTime, oShift)
        If dpm Is Nothing Then Return Nothing
        Return dpm.Make7DayDataPointsSet(dtmUpdateTime)

    End Function

#Region "Get the dataset of data points (7 days) for a given data item (state type) and machine"

    Private Function FetchStateDataPoint(ByVal oReader As OleDbDataReader, ByVal di As MEvDataItem, ByVal oShift As MEvShift, ByVal recordNumber As Integer) As MEvStateDataPoint

        Dim dr As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(oReader, di, recordNumber)
        Return MEvStateDataPoint.CreateUncategorized(dr, oShift)

    End Function

    ''' <summary>
    ''' Reads one state item's points for one machine over the points object's window. The main
    ''' query reads state-end rows that overlap the window (elapsed start by the window end, stamp
    ''' at or after the window start). If there are none, the newest state-end row stamped by the
    ''' window end is added, even when it lies wholly before the window. Otherwise, when the last
    ''' state ended before the window end, the first state-begin row in that gap is added.
    ''' </summary>
    Private Function Build7DayStateGetDataPoints(ByVal edi As MEvDataItem, ByVal mt As MachineTool, ByVal styleId As MEvDataPoints.StyleId, ByVal dtmUpdateTime As Date, ByVal oShift As MEvShift) As MEvStateDataPoints

        Dim dbdpsDayBreakDown As MEvStateDataPoints = MEvStateDataPoints.Create(edi, styleId, dtmUpdateTime)
        Dim strQuery As String
        Dim strWhereFirstHalfZero As String = "SELECT * FROM " & SQLDelimit(TableName) _
                            & " WHERE " & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
                            & " = " & mt.Id _
                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
                            & " = " & edi.Properties.DataItemNumber

        strQuery = strWhereFirstHalfZero _
                                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                            & " = " & CType(MEvConstants.EMEvValueRoleId.StateEndElapsedTime, Integer) _
                                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ElapsedTimeStartTime.ToString) _
                                            & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                            & " >= " & SQLDateTime(dbdpsDayBreakDown.StartDate) _
                                            & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))

            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery

            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                Dim dp As MEvStateDataPoint
                '
                '   Try to fetch all the completed state points with a state start in the required time span
                '
                Dim idr As Integer = 0
                While (oReader.Read)
                    idr += 1
                    dp = FetchStateDataPoint(oReader, edi, oShift, idr)
                    If Not (dp Is Nothing) Then
                        dbdpsDayBreakDown.Add(dp)
                    End If
                End While
            End Using
            '
            '   If none, get the last state end before the end of the requested time span
            '
            If (dbdpsDayBreakDown.Items.Count = 0) Then
                ' The newest state end stamped by the window end is read first by descending
                ' stamp, and only that one row is added.
                strQuery = strWhereFirstHalfZero _
                                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                            & " = " & CType(MEvConstants.EMEvValueRoleId.StateEndElapsedTime, Integer) _
                                            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                            & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                                            & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & " DESC"
                '
                '
                oCommand.CommandText = strQuery
                '
                Using oNR As OleDbDataReader = oCommand.ExecuteReader()
                    Dim inr As Integer = 0
                    While (oNR.Read)
                        inr += 1
                        Dim dbydpLast As MEvStateDataPoint = FetchStateDataPoint(oNR, edi, oShift, inr)
                        If (Not dbydpLast Is Nothing) Then
                            dbdpsDayBreakDown.Add(dbydpLast)
                        End If
                        Exit While
                    End While
                End Using
            Else
                'Check last state; if there is a gap in the timeline between the last state end and the
                'end of the date span,
                'look for another state
                Dim dbydpLast As MEvStateDataPoint = dbdpsDayBreakDown.Items.Last
                ' A gap between the last state end and the window end is filled with the state
                ' that began in it, if there is one.
                If (dbydpLast.HasStateEnd) And (dbydpLast.StateEnd < dbdpsDayBreakDown.EndDate) Then
                    'Get first state start after the last state end before end of span
                    strQuery = strWhereFirstHalfZero _
                                                & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
                                                & " = " & CType(MEvConstants.EMEvValueRoleId.StateBegins, Integer) _
                                                & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                                & " >= " & SQLDateTime(dbydpLast.StateEnd) _
                                                & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
                                                & " <= " & SQLDateTime(dbdpsDayBreakDown.EndDate) _
                                                & " ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString)
                    '
                    '
                    oCommand.CommandText = strQuery
                    '
                    Using oNR As OleDbDataReader = oCommand.ExecuteReader()
                        Dim inr As Integer = 0
                        While (oNR.Read)
                            inr += 1
                            Dim dbydpNext As MEvStateDataPoint = FetchStateDataPoint(oNR, edi, oShift, inr)
                            If Not (dbydpNext Is Nothing) Then
                                dbdpsDayBreakDown.Add(dbydpNext)
                            End If
                            Exit While
                        End While
                    End Using
                End If

            End If

        End Using

        Return dbdpsDayBreakDown

    End Function

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Every query, insert and update in this class works on this one table.
    ''' </summary>
    Public ReadOnly Property TableName() As String
        Get
            Return "MachEv2"
        End Get
    End Property
    '
    '
    '
    Public Function GetStart(ByVal dr As MEvDataRecord) As MEvDataRecord
        ' Finds the begin record for a state or session record. Begin records (StateBegins,
        ' SessionOpen) are returned as they are. End and mark records look up the row whose
        ' SerialNumber equals their StartSerialNumber. Other roles and value types give Nothing,
        ' and so does a lookup with no match.
        If (dr Is Nothing) _
        Then
            Return Nothing
        End If

        Dim strStartSerialNumber As String
        '
        '
        '
        Select Case dr.Value.TypeId

            Case MEvConstants.EMEvValueTypeId.State
                Select Case dr.Value.RoleId
                    Case MEvConstants.EMEvValueRoleId.StateEndElapsedTime
                        '
                        ' the serial numbers point to the end record. They must now point to the original begin record
                        '
                        strStartSerialNumber = dr.StartSerialNumber
                    Case MEvConstants.EMEvValueRoleId.StateBegins
                        Return dr
                    Case Else
                        Return Nothing
                End Select
            Case MEvConstants.EMEvValueTypeId.Session
                Select Case dr.Value.RoleId
                    Case MEvConstants.EMEvValueRoleId.SessionOpen
                        Return dr
                    Case MEvConstants.EMEvValueRoleId.SessionClose, MEvConstants.EMEvValueRoleId.SessionMark
                        '
                        ' the serial numbers point to the end record. They must now point to the original begin record
                        '
                        strStartSerialNumber = dr.StartSerialNumber
                    Case Else
                        Return Nothing
                End Select
            Case Else
                Return Nothing
        End Select
        '
        '
        '
        Const conStart As String = "SELECT * FROM "

        ' Only the current edit version is read, so after an edit the lookup returns the new copy,
        ' which keeps the serial number, and not the replaced row.
        Dim strQuery As String = conStart _
            & SQLDelimit(TableName) _
            & vbCrLf & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.SerialNumber.ToString) _
            & " = " & SQLQuote(strStartSerialNumber) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
            & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d")
        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                Dim drResult As MEvDataRecord = Nothing
                Dim idr As Integer = 0
                While oDataReader.Read
                    idr += 1
                    '
                    ' use the data item object because it is always needed
                    '
                    Dim drData As MEvDataRecord = MEvDataRecord.ReadFromDataRecord( _
                        oDataReader _
                        , dr.DataItemObject _
                        , drResult _
                        , idr _
                    )
                    ' Each read receives the previous record through drResult, and the first row
                    ' that reads successfully is returned.
                    drResult = drData
                    If Not (drData Is Nothing) Then
                        Return drResult
                    End If
                End While
            End Using
        End Using

        Return Nothing
    End Function
    '
    '
    '
    Public Function GetMarks(ByVal dr As MEvDataRecord) As List(Of MEvDataRecord)

        ' The list is returned empty, never as Nothing, for a missing record, a record that is not
        ' a session, or a role other than open and close.
        Dim al As New List(Of MEvDataRecord)
        Dim strStartSerialNumber As String
        If (dr Is Nothing) _
        Then
            Return al
        End If

        Select Case dr.Value.TypeId
            Case MEvConstants.EMEvValueTypeId.Session
                Select Case dr.Value.RoleId
                    Case MEvConstants.EMEvValueRoleId.SessionOpen
                        '
                        ' the start record is the record itself
                        '
                        strStartSerialNumber = dr.SerialNumber
                    Case MEvConstants.EMEvValueRoleId.SessionClose
                        '
                        ' the serial numbers point to the end record. They must now point to the original begin record
                        '
                        strStartSerialNumber = dr.StartSerialNumber
                    Case Else
                        Return al
                End Select
            Case Else
                Return al
        End Select

        '
        '
        '
        Const conStart As String = "SELECT * FROM "

        ' Selects the current mark rows of the session through their StartSerialNumber, ordered by
        ' stamp, with Id breaking ties between equal stamps.
        Dim strQuery As String = conStart _
            & SQLDelimit(TableName) _
            & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.StartSerialNumber.ToString) _
            & " = " & SQLQuote(strStartSerialNumber) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
            & " = " & CType(MEvConstants.EMEvValueRoleId.SessionMark, Integer) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
            & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d") _
            & vbCrLf & "ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & "," & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                Dim drResult As MEvDataRecord = Nothing
                Dim idr As Integer = 0
                While oDataReader.Read
                    idr += 1
                    '
                    ' use the data item object because it is always needed
                    '
                    Dim drData As MEvDataRecord = MEvDataRecord.ReadFromDataRecord( _
                        oDataReader _
                        , dr.DataItemObject _
                        , drResult _
                        , idr _
                    )
                    ' Rows that cannot be read into a record are left out, and the list keeps the
                    ' query order.
                    drResult = drData
                    If Not (drData Is Nothing) Then
                        al.Add(drData)
                    End If
                End While
            End Using
        End Using

        Return al
    End Function
    '
    '
    '
    Public Function GetDateRange(ByVal idi As IMEvDataItem, ByVal im As MachineToolBase, ByVal editedFilter As EEditedFilter) As MEvDateRange
        ' Builds the date range for one machine and one data item from the current rows that match
        ' the edited filter, together with a session count for the same item. A failing query is
        ' shown in a message box with its text, and Nothing is returned.
        Dim di As MEvDataItem = MyData.MachineEventHandler.DataItems.ItemByReference(idi)
        '
        ' count all "session close" records regardless of the start time and end time and if data is edited or not.
        ' This part of the algorithm does not account for the two independent and dynamic timeline filters.
        ' The dynamic filter is built by including all records that match the filter condition but can be counted
        ' as long as their value is constant.
        '
        ' Note: this part can be speeded by using the time span criteria but a shift for the start time may have to be applied though.
        '
        Dim intSessionCount As Integer = GetSessionCount(di, im, editedFilter)
        ' The selected columns are the ones MEvDateRange.FetchData reads; both sides use
        ' SQLFieldList, so they stay in step.
        Dim strFields As String = MEvDateRange.SQLFieldList
        '
        ' Create the SQL query
        '
        Dim strQuery As String _
            = "SELECT " & strFields _
            & " FROM " & SQLDelimit(TableName) _
            & " WHERE " _
            & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
            & " = " & im.Id _
            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
            & " = " & di.BaseDataItemNumber _
            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
            & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d") _
            & GetEditedFilterClause(editedFilter)
        '
        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    ' Returning inside the Using blocks still closes the reader and the
                    ' connection.
                    Return MEvDateRange.FetchData(di, im, intSessionCount, oDataReader)
                End Using
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
            End Try
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Edited copies carry a RecordVersion one higher than the row they replace, so a version above
    ''' 1 marks an edited record and a version of 1 an original. CurrentAll adds no condition.
    ''' </summary>
    Private Function GetEditedFilterClause(ByVal editedFilter As EEditedFilter) As String
        Select Case editedFilter
            Case EEditedFilter.CurrentEdited
                Return vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.RecordVersion.ToString) & " > 1"
            Case EEditedFilter.CurrentOriginal
                Return vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.RecordVersion.ToString) & " = 1"
            Case Else
                Return ""
        End Select
    End Function
    '
    '
    Public Function GetMostRecentEventTime(ByVal idi As IMEvDataItem, ByVal im As MachineToolBase) As Date

        ' Returns the newest stamp for this machine and item across all roles and edit statuses. A
        ' missing machine, an unknown item, no rows or a failed query all give MinValue.
        If (im Is Nothing) _
        Then

            Return DateTime.MinValue

        End If
        Dim di As MEvDataItem = MyData.MachineEventHandler.DataItems.ItemByReference(idi)
        If (di Is Nothing) Then
            Return DateTime.MinValue
        End If
        '
        ' Create the SQL query
        '
        Dim strQuery As String _
            = "SELECT TOP 1 " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & " FROM " & SQLDelimit(TableName) _
            & vbCrLf & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
            & " = " & im.Id _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
            & " = " & di.BaseDataItemNumber _
            & vbCrLf & "ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & " DESC"
        '
        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    If (oDataReader.FieldCount() < 1) Then
                        Return DateTime.MinValue
                    End If
                    If (oDataReader.Read) Then
                        ' The first column is the stamp. A stamp that cannot be read as a date
                        ' throws, the error is shown, and MinValue is returned.
                        Return oDataReader.GetDateTime(0)
                    End If
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

        Return DateTime.MinValue
    End Function
    '
    '
    '
    Public Function GetNextRecord(ByVal vrid As MEvConstants.EMEvValueRoleId, ByVal r As MEvDataRecord, ByVal di As MEvDataItem) As MEvDataRecord
        '
        ' Create the SQL query
        '
        If r Is Nothing Then Return Nothing
        ' Finds the first row of the given role stamped strictly after r, for r's connection and
        ' data item number, earliest first; di is used only to read the row. A missing record or
        ' item, no match or a failed query gives Nothing.
        If di Is Nothing Then Return Nothing
        Dim strQuery As String _
            = "SELECT TOP 1 * FROM " & SQLDelimit(TableName) _
            & vbCrLf & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
            & " = " & r.ConnectionId _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
            & " = " & r.DataItemNumber _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & " > " & SQLDateTime(r.DateTimeStamp) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
            & " = " & vrid.ToString("d") _
            & vbCrLf & "ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString)
        '
        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    Dim idr As Integer = 0
                    If (oDataReader.Read) Then
                        idr += 1
                        Return MEvDataRecord.ReadFromDataRecord(oDataReader, di, idr)
                    End If
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

        Return Nothing
    End Function
    '
    '
    '
    Private Function GetSessionCount(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal editedFilter As EEditedFilter) As Integer
        'The count does not depend on the last web events received being located on the
        'last page.
        Dim intOpenSessionCount As Integer = GetSessionCountRecordsByRole(di, im, MEvConstants.EMEvValueRoleId.SessionOpen, editedFilter)
        Dim intClosedSessionCount As Integer = GetSessionCountRecordsByRole(di, im, MEvConstants.EMEvValueRoleId.SessionClose, editedFilter)

        ' The count is the larger of the open and close counts, so a session still running is
        ' counted; for example, 12 opens and 11 closes give 12.
        If intOpenSessionCount > intClosedSessionCount Then
            Return intOpenSessionCount
        Else
            Return intClosedSessionCount
        End If

    End Function

    ''' <summary>
    ''' Counts the rows of one role for the machine and the item's base number, current edit status
    ''' only, over all time. A failed query is shown, and 0 is returned.
    ''' </summary>
    Private Function GetSessionCountRecordsByRole(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal roleId As MEvConstants.EMEvValueRoleId, ByVal editedFilter As EEditedFilter) As Integer

        '
        ' count all records of the given role regardless of the
        ' start time and end time.
        '
        '
        ' Create the SQL query
        '
        Dim strQuery As String _
            = "SELECT COUNT(*) " _
            & " FROM " & SQLDelimit(TableName) _
            & " WHERE " _
            & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
            & " = " & im.Id _
            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
            & " = " & di.BaseDataItemNumber _
            & " AND " & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) _
            & " = " & CType(roleId, Integer) _
            & "AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
            & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d") _
            & GetEditedFilterClause(editedFilter)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    If (oDataReader.HasRows) Then
                        While oDataReader.Read
                            Dim intCount As Integer = oDataReader.GetInt32(0)
                            If (intCount > 0) Then
                                Return intCount
                            Else
                                Return 0
                            End If
                        End While
                    End If
                    Return 0
                End Using
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
            End Try
        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Follows the same rule as GetSessionCount, restricted to rows stamped between startTime and
    ''' endTime inclusive. An unresolved data item gives 0.
    ''' </summary>
    Public Function GetSessionCountForTimeSpan(ByVal idi As IMEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal editedFilter As EEditedFilter) As Integer
        Dim di As MEvDataItem = MyData.MachineEventHandler.DataItems.ItemByReference(idi)
        '
        ' count all "session close" records regardless of the start time and end time and if data is edited or not.
        ' This part of the algorithm does not account for the two independent and dynamic timeline filters.
        ' The dynamic filter is built by including all records that match the filter condition but can be counted
        ' as long as their value is constant.
        '
        ' Note: this part can be speeded by using the time span criteria but a shift for the start time may have to be applied though.
        '

        If (di Is Nothing) Then Return 0

        Dim intSessionOpenCount As Integer = GetSessionCountRecordsByRole(di, im, startTime, endTime, MEvConstants.EMEvValueRoleId.SessionOpen, editedFilter)
        Dim intSessionCloseCount As Integer = GetSessionCountRecordsByRole(di, im, startTime, endTime, MEvConstants.EMEvValueRoleId.SessionClose, editedFilter)

        If intSessionOpenCount > intSessionCloseCount Then
            Return intSessionOpenCount
        Else
            Return intSessionCloseCount
        End If

    End Function

    ''' <summary>
    ''' The FROM and WHERE part is shared with the record readers, so the counts and the lists use
    ''' the same conditions.
    ''' </summary>
    Private Function GetSessionCountRecordsByRole(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal roleId As MEvConstants.EMEvValueRoleId, ByVal editedFilter As EEditedFilter) As Integer

        '
        ' count all records of the given role within the
        ' start time and end time.
        '

        '
        ' Create the SQL query
        '
        Dim strQuery As String _
            = "SELECT COUNT(*) " _
            & GetSessionFilterByRoleFromWhere(di, im, startTime, endTime, roleId, EGetSessionFilterByRoleFromWhereModeId.Standard, editedFilter)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    If (oDataReader.HasRows) Then
                        While oDataReader.Read
                            Dim intCount As Integer = oDataReader.GetInt32(0)
                            If intCount > 0 Then
                                Return intCount
                            Else
                                Return 0
                            End If
                        End While
                    End If
                    Return 0
                End Using
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
            End Try
        End Using

        Return 0
    End Function
    '
    '
    '
    Friend Function GetFilteredSessionRecords(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal editedFilter As EEditedFilter) As List(Of MEvDataRecord)
        '
        ' Create the SQL query
        '
        Dim cal As New List(Of MEvDataRecord)

        '
        ' The call typically returns the earliest session that ends in the requested time span,
        ' it will however fail if there is no session end in the given timespan for a given data
        ' item.
        Dim oDR As MEvDataRecord = GetFilteredSessionRecordsFirstEndRecord(di, im, startTime, endTime, editedFilter)
        ' Without a close row in the span there is nothing to anchor the list, so an empty list is
        ' returned.
        If oDR Is Nothing Then Return cal

        ' Set the start time so that the session is within the filter conditions
        '
        startTime = oDR.ElapsedTime.StartTime

        ' The start is moved back to the first session's run start and open rows are included, so
        ' that session's opening row is in the list. Example: a span of 08:00–16:00 whose first
        ' close is at 08:20 with run start 07:50 becomes 07:50–16:00, which takes in the 07:50
        ' open row.
        Dim strQuery As String _
            = "SELECT * " _
            & GetSessionFilterByRoleFromWhere(di, im, startTime, endTime, MEvConstants.EMEvValueRoleId.SessionClose, EGetSessionFilterByRoleFromWhereModeId.IfSessionEndIncludeSessionStart, editedFilter) _
            & vbCrLf & "ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & ", " & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    If (oDataReader.HasRows) Then
                        Dim idr As Integer = 0
                        While oDataReader.Read
                            idr += 1
                            Dim dr As MEvDataRecord = MEvDataRecord.ReadFromDataRecord(oDataReader, di, idr)
                            If Not (dr Is Nothing) Then
                                cal.Add(dr)
                            End If
                        End While
                    End If
                End Using
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
            End Try
        End Using

        Return cal

    End Function

    ''' <summary>
    ''' This function tries to locate the first session end that falls in the given time span
    ''' This will however fail if there is no session end in the given timespan for a given data
    ''' item
    ''' </summary>
    ''' <param name="di"></param>
    ''' <param name="im"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <param name="editedFilter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetFilteredSessionRecordsFirstEndRecord(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal editedFilter As EEditedFilter) As MEvDataRecord
        '
        ' Create the SQL query
        '
        Dim strQuery As String _
            = "SELECT TOP 1 * " _
            & GetSessionFilterByRoleFromWhere(di, im, startTime, endTime, MEvConstants.EMEvValueRoleId.SessionClose, EGetSessionFilterByRoleFromWhereModeId.Standard, editedFilter) _
            & vbCrLf & "ORDER BY " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) & ", " & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString)

        Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
            oCnn.Open()

            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strQuery
            Try
                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    ' get the date span information
                    If (oDataReader.HasRows) Then
                        Dim idr As Integer = 0
                        If (oDataReader.Read) Then
                            idr += 1
                            ' TOP 1 with the stamp-then-Id order gives the earliest close row in
                            ' the span. Nothing is returned when there is none or the query fails.
                            Return MEvDataRecord.ReadFromDataRecord(oDataReader, di, idr)
                        End If
                    End If
                End Using
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
            End Try
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the shared FROM and WHERE clause: machine, base data item number, role, stamp between
    ''' the two times inclusive, current edit status and the edited filter. In
    ''' IfSessionEndIncludeSessionStart mode with the close role, open rows are accepted as well,
    ''' and the parentheses keep that OR from escaping the other conditions.
    ''' </summary>
    Private Function GetSessionFilterByRoleFromWhere(ByVal di As MEvDataItem, ByVal im As MachineToolBase, ByVal startTime As Date, ByVal endTime As Date, ByVal roleId As MEvConstants.EMEvValueRoleId, ByVal roleMode As EGetSessionFilterByRoleFromWhereModeId, ByVal editedFilter As EEditedFilter) As String
        Dim valueRoleFilter As String = SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & roleId.ToString("d")

        If roleId = MEvConstants.EMEvValueRoleId.SessionClose Then
            Select Case roleMode
                Case EGetSessionFilterByRoleFromWhereModeId.IfSessionEndIncludeSessionStart
                    valueRoleFilter = valueRoleFilter & vbCrLf & vbTab & "OR " _
                    & SQLDelimit(MEvDataRecord.EFieldId.ValueRoleId.ToString) & " = " & MEvConstants.EMEvValueRoleId.SessionOpen.ToString("d")
                Case Else
            End Select
        End If

        Return " FROM " & SQLDelimit(TableName) _
            & vbCrLf & "WHERE " _
            & SQLDelimit(MEvDataRecord.EFieldId.ConnectionId.ToString) _
            & " = " & im.Id _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DataItemNumber.ToString) _
            & " = " & di.BaseDataItemNumber _
            & vbCrLf & "AND (" & valueRoleFilter & ")" _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & " >= " & SQLDateTime(startTime) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.DateTimeStamp.ToString) _
            & " <= " & SQLDateTime(endTime) _
            & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
            & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d") _
            & GetEditedFilterClause(editedFilter)
    End Function
    '
    '
    '
    Public Function SaveChanges( _
        ByVal changeType As EChangeType _
        , ByVal originalItem As MEvHistoryListItem _
        , ByVal ud As EditingUserAndDate _
        , ByRef newMarkOrEndRecord As MEvDataRecord _
        , ByRef newStartRecord As MEvDataRecord _
    ) As Boolean
        '
        ' If there is no item then simply return failure
        '
        If (originalItem Is Nothing) _
        Then
            ' Without an item nothing is saved, and the ByRef records are left untouched.
            Return False
        End If
        '
        ' If there are no changes then simply return
        '
        Dim uv As MEvHistoryListItem.UpdatedValues = originalItem.GetUpdatedValues()
        ' An item without pending changes is not saved, and False is returned.
        If Not (uv.HasChanges()) Then
            Return False
        End If
        '
        ' custom code for handling start time changes
        '
        Select Case changeType


            Case EChangeType.EndRecord
                ' For a session end record, a change to the start time or to the next idle start
                ' must also be written to the session's start record, which GetStart finds. That
                ' record is saved first, and its re-read copy is returned through newStartRecord,
                ' or Nothing when it could not be saved.
                If (TypeOf (originalItem) Is MEvSessionHistoryItem) _
                And (uv.HasChange(PendingChange.EChangeId.StartTime) _
                      Or uv.HasChange(PendingChange.EChangeId.NextIdleStart)) _
                Then
                    '
                    ' if start time is changed then the start record must be updated too
                    ' store the start record for return by reference
                    '

                    newStartRecord = SaveChangesByType _
                        (EChangeType.StartRecord _
                        , GetStart(originalItem.DataRecord) _
                        , uv _
                        , ud _
                    )

                End If
                '
                ' The start must be first because the end value depends on it
                '
        End Select

        '
        ' changes can be specified by type
        '
        newMarkOrEndRecord = SaveChangesByType(changeType, originalItem.DataRecord, uv, ud)
        ' Success depends only on the main record's copy. A failed start record update shows up in
        ' newStartRecord but does not make the result False.
        Return ((Not newMarkOrEndRecord Is Nothing))
    End Function
    '
    '
    '
    Public Enum EChangeType
        ''' <summary>
        ''' Selects the insert builder in SaveChangedBuildInsertQuery; each builder decides which
        ''' columns the edit recomputes for that kind of record.
        ''' </summary>
        StartRecord
        MarkRecord
        EndRecord
    End Enum
    '
    '
    '
    'Change the original state of the original record to replaced
    'Depending on the change type, add new records.
    'Copy the original record and change the fields that have
    'an entry in the uv
    '
    Private Function SaveChangesByType( _
        ByVal changeType As EChangeType _
        , ByVal originalRecord As MEvDataRecord _
        , ByVal uv As MEvHistoryListItem.UpdatedValues _
        , ByVal ud As EditingUserAndDate _
    ) As MEvDataRecord


        '
        ' make a copy of the original record before it is updated
        ' it needs to be reloaded from the database because the original
        ' data object will be updated immediately below
        '
        Dim strQuery As String _
        = "SELECT * FROM " & TableName _
        & vbCrLf & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString) _
        & " = " & originalRecord.Id


        ' Sequence: reload the row by Id, insert an edited copy, mark the original Replaced on
        ' the same connection, then re-read the current version by serial number. The result
        ' is that re-read copy, or Nothing when the INSERT fails, when no current row is found
        ' or when an exception reaches the outer catch.
        Try
            Using oCnn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.HistoryDb))
                Dim strInsert As String
                Dim nInsert As Integer
                oCnn.Open()

                Dim oCommand As OleDbCommand = oCnn.CreateCommand()
                ' The builder executes this select-by-Id command to read the stored row. The same
                ' command object is then reused for the insert and for the re-read.
                oCommand.CommandText = strQuery

                Try

                    strInsert = ""
                    ' The builder returns False when the row cannot be read. Nothing is then
                    ' inserted or marked, and the re-read below returns the unchanged current
                    ' version.
                    If (SaveChangedBuildInsertQuery(changeType, oCommand, originalRecord, uv, ud, strInsert)) Then
                        oCommand.CommandText = strInsert
                        Try
                            nInsert = oCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            Dim strMessage As String = ex.Message & vbCrLf & vbCrLf & strInsert
                            Debug.Print(strMessage)
                            MsgBox(strMessage)
                            ' The original stays current, and no copy is returned.
                            Return Nothing
                        End Try

                        ' Marking happens only after the insert succeeded, on the same connection.
                        ' A failed insert returns earlier and leaves the original as the current
                        ' row.
                        MarkRecordAsReplaced(oCnn, originalRecord, ud)
                    End If

                Catch ex As Exception
                    ' An exception from the builder or from marking is shown here, and the method
                    ' still goes on to the re-read.
                    MsgBox(ex.Message & vbCrLf & vbCrLf & strQuery)
                End Try
                '
                ' re-read the current version of the original record
                '
                Dim strCurrentQuery As String = "SELECT * FROM " & TableName _
                & vbCrLf & "WHERE " & SQLDelimit(MEvDataRecord.EFieldId.SerialNumber.ToString) _
                & " = " & SQLQuote(originalRecord.SerialNumber) _
                & vbCrLf & "AND " & SQLDelimit(MEvDataRecord.EFieldId.EditStatusId.ToString) _
                & " = " & MEvConstants.EMEvEditStatusId.Current.ToString("d")

                ' The copy keeps the original's serial number, so after a successful edit this
                ' query finds the copy; when the builder failed, it finds the original.
                oCommand.CommandText = strCurrentQuery

                Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                    If (oDataReader.HasRows) Then
                        Dim idr As Integer = 0
                        If oDataReader.Read Then
                            idr += 1
                            Return MEvDataRecord.ReadFromDataRecord(oDataReader, originalRecord.DataItemObject, idr)
                        End If
                    End If

                End Using

            End Using
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
        End Try

        Return Nothing
    End Function
    '
    '
    '
    Private Function SaveChangedBuildInsertQuery( _
        ByVal changeType As EChangeType _
        , ByVal oCommand As OleDbCommand _
        , ByVal originalRecord As MEvDataRecord _
        , ByVal uv As MEvHistoryListItem.UpdatedValues _
        , ByVal ud As EditingUserAndDate _
        , ByRef newQuery As String _
    ) As Boolean
        Select Case changeType
            Case EChangeType.StartRecord

                Return SaveChangedBuildInsertQueryStart(oCommand, originalRecord, uv, ud, newQuery)

            Case EChangeType.MarkRecord

                Return SaveChangedBuildInsertQueryMark(oCommand, originalRecord, uv, ud, newQuery)

            Case EChangeType.EndRecord

                Return SaveChangedBuildInsertQueryEnd(oCommand, originalRecord, uv, ud, newQuery)
        End Select

        ' An unknown change type builds no query.
        Return False
    End Function

#Region "End Record"

    ''' <summary>
    ''' Builds the INSERT for an edited end record. Each column of the stored row is matched to an
    ''' EFieldId by name; a column with no matching member throws in Enum.Parse and is skipped by
    ''' the catch. A column takes part when it has a value or when the edit rewrites it. Stamp, run
    ''' and idle columns are recomputed from the new times, bad parts and nominal seconds come from
    ''' the edit or the row, and the remaining columns go through the copy helper.
    ''' </summary>
    Private Function SaveChangedBuildInsertQueryEnd( _
        ByVal oCommand As OleDbCommand _
        , ByVal originalRecord As MEvDataRecord _
        , ByVal uv As MEvHistoryListItem.UpdatedValues _
        , ByVal ud As EditingUserAndDate _
        , ByRef newQuery As String _
    ) As Boolean

        Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
            If Not (oDataReader.HasRows) Then
                Return False
            End If
            If Not (oDataReader.Read()) Then
                Return False
            End If
            '
            ' get the original ending time
            '
            Dim dtmTimeStamp As Date = Nothing
            Dim dtmIdleTimeStartTime As Date = Nothing
            Dim tsIdleElapsedTime As TimeSpan = Nothing
            Dim dtmStartTime As Date = Nothing
            Dim tsRunElapsedTime As TimeSpan = Nothing

            Dim iBadParts As Integer = 0
            Dim nominalSeconds As Integer = 0
            '
            ' build insert query in two parts
            ' 1. field names
            ' 2. field values
            '
            Dim bFirst As Boolean = False
            Dim strInsertFields As New StringBuilder
            Dim strInsertValues As New StringBuilder

            ' Track if the Mark Time is not changing to a new value.
            Dim bStoredTimeStampKept As Boolean = False

            ' Derived columns use variables set by earlier columns in this loop: DateOnly and
            ' TimeOnly use the stamp, elapsed spans use the stamp and start, and idle spans
            ' use the start. The row's column order must therefore put DateTimeStamp before
            ' those and ElapsedTimeStartTime before IdleTimeStartTime. Otherwise the default
            ' Date is used.
            For iField As Integer = 0 To (oDataReader.FieldCount() - 1)
                Dim bIsDBNull As Boolean = oDataReader.IsDBNull(iField)
                Dim strFieldName As String = oDataReader.GetName(iField)
                Try

                    Dim oField As MEvDataRecord.EFieldId = [Enum].Parse(GetType(MEvDataRecord.EFieldId), strFieldName, True)
                    Dim bSelect As Boolean = True
                    Dim strFieldNewValue As String = ""
                    Dim bNoMapping As Boolean = False

                    ' Null columns are left out unless IsRecordModifyingFieldEnd names them as
                    ' rewritten by this edit. Bookkeeping columns such as RecordVersion and
                    ' OriginalId are always named, so they are considered even when null in the
                    ' stored row.
                    If Not (bIsDBNull) _
                        Or IsRecordModifyingFieldEnd(oField, uv) _
                    Then
                        Select Case oField
                            Case MEvDataRecord.EFieldId.DateTimeStamp
                                ' EndTime takes precedence over MarkTime, and the stored stamp
                                ' is used when neither is given. bStoredTimeStampKept becomes True
                                ' only in that last case.
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.EndTime, dtmTimeStamp) Then
                                    If Not uv.GetNewTimestamp(PendingChange.EChangeId.MarkTime, dtmTimeStamp) Then
                                        dtmTimeStamp = oDataReader.GetDateTime(iField)
                                        bStoredTimeStampKept = True
                                    End If
                                End If
                                strFieldNewValue = SQLDateTime(dtmTimeStamp)

                            Case MEvDataRecord.EFieldId.DateOnly
                                ' DateOnly and TimeOnly repeat the new stamp, so all three stamp
                                ' columns stay consistent.
                                strFieldNewValue = SQLDateOnly(dtmTimeStamp)

                            Case MEvDataRecord.EFieldId.TimeOnly
                                strFieldNewValue = SQLTimeOnly(dtmTimeStamp)

                            Case MEvDataRecord.EFieldId.ElapsedTimeStartTime
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.StartTime, dtmStartTime) Then
                                    dtmStartTime = oDataReader.GetDateTime(iField)
                                End If
                                ' Run span = end stamp minus run start. Example: end
                                ' 10:30 and start 09:45 give 2700 s, so ElapsedTimeTotalDays is 0.
                                tsRunElapsedTime = dtmTimeStamp.Subtract(dtmStartTime)
                                strFieldNewValue = SQLDateTime(dtmStartTime)

                            Case MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds
                                strFieldNewValue = tsRunElapsedTime.TotalSeconds.ToString

                            Case MEvDataRecord.EFieldId.ElapsedTimeTotalDays
                                ' Days is only the whole-day part: a 26-hour span stores 1 here
                                ' and its remaining 2 hours in the fraction column.
                                strFieldNewValue = tsRunElapsedTime.Days.ToString

                            Case MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay
                                ' The span is added to today's midnight and only the time part is
                                ' written; for example, 2700 seconds give 00:45:00.
                                strFieldNewValue = SQLTimeOnly(DateTime.Today.Add(tsRunElapsedTime))

                            Case MEvDataRecord.EFieldId.IdleTimeStartTime
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.NextIdleStart, dtmIdleTimeStartTime) Then
                                    dtmIdleTimeStartTime = oDataReader.GetDateTime(iField)
                                End If
                                ' Idle span = run start minus idle start. Example:
                                ' start 09:45 and idle start 09:30 give 900 s. This value also
                                ' feeds the NextIdle columns through the copy helper.
                                tsIdleElapsedTime = dtmStartTime.Subtract(dtmIdleTimeStartTime)
                                strFieldNewValue = SQLDateTime(dtmIdleTimeStartTime)

                            Case MEvDataRecord.EFieldId.IdleTimeTotalSeconds
                                strFieldNewValue = tsIdleElapsedTime.TotalSeconds.ToString

                            Case MEvDataRecord.EFieldId.IdleTimeTotalDays
                                strFieldNewValue = tsIdleElapsedTime.Days.ToString

                            Case MEvDataRecord.EFieldId.IdleTimeFractionOfDay
                                strFieldNewValue = SQLTimeOnly(DateTime.Today.Add(tsIdleElapsedTime))

                            Case MEvDataRecord.EFieldId.BadPartsThisCycle
                                ' The edited count is used when one is given; otherwise the stored
                                ' count is copied.
                                If Not uv.GetNewBadPartsThisCycle(iBadParts) Then
                                    iBadParts = oDataReader.GetInt32(iField)
                                End If
                                strFieldNewValue = iBadParts.ToString()

                            Case MEvDataRecord.EFieldId.NominalSeconds
                                If Not uv.GetNewBadPartsNominalSeconds(nominalSeconds) Then
                                    nominalSeconds = oDataReader.GetInt32(iField)
                                End If
                                strFieldNewValue = nominalSeconds.ToString()

                            Case MEvDataRecord.EFieldId.ValueStatusId
                                ' When the stamp was kept, status and reason are copied from the
                                ' row. When the end or mark time changed, status is reset to
                                ' Normal and the reason to NULL.
                                If bStoredTimeStampKept Then
                                    bNoMapping = True
                                Else
                                    strFieldNewValue = MEvConstants.EMEvValueStatusId.Normal.ToString("d")
                                End If

                            Case MEvDataRecord.EFieldId.ValueReason
                                If bStoredTimeStampKept Then
                                    bNoMapping = True
                                Else
                                    strFieldNewValue = "NULL"
                                End If

                            Case Else
                                ' get the value from the original record
                                bNoMapping = True
                        End Select

                        '
                        ' get the new value of the field from the original data source
                        '
                        If bNoMapping _
                        Then
                            ' The idle span is passed for the NextIdle columns and the run span as
                            ' zero, so the helper writes 0 to EditedValueRoleId and to each edited
                            ' cycle time and run time column.
                            bSelect = SaveChangedBuildInsertQueryCopyFieldValue( _
                                    oDataReader _
                                    , iField _
                                    , oField _
                                    , originalRecord _
                                    , tsIdleElapsedTime _
                                    , TimeSpan.Zero _
                                    , ud _
                                    , strFieldNewValue _
                                )
                        End If


                        ' Columns the helper declines are left out of both lists. bFirst adds the
                        ' comma from the second column on, keeping names and values in the same
                        ' order.
                        If bSelect _
                        Then
                            If bFirst _
                            Then
                                strInsertFields.Append(", ")
                                strInsertValues.Append(", ")
                            End If
                            bFirst = True
                            strInsertFields.Append(SQLDelimit(oField.ToString()))
                            strInsertValues.Append(strFieldNewValue)
                            Debug.Print(oField.ToString("d") & ":" & oField.ToString & " = " & strFieldNewValue)
                        End If
                    End If

                Catch ex As Exception
                    Debug.Print("Field: " & strFieldName & ": " & ex.Message)
                End Try

            Next

            ' The two lists form one INSERT statement, which the caller runs on the same
            ' connection.
            newQuery = "INSERT INTO " _
                & SQLDelimit(TableName) _
                & vbCrLf & "(" _
                & strInsertFields.ToString() _
                & ")" _
                & vbCrLf & "VALUES (" _
                & strInsertValues.ToString() _
                & ")"
            Return True


        End Using

        Return False
    End Function

    ''' <summary>
    ''' This function copies the value of the indicated field using the supplied default values if the field is not initialized.
    ''' </summary>
    ''' <param name="oDataReader"></param>
    ''' <param name="i"></param>
    ''' <param name="fieldId"></param>
    ''' <param name="originalRecord"></param>
    ''' <param name="newIdleElapsedTime"></param>
    ''' <param name="newRunElapsedTime"></param>
    ''' <param name="ud"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>for default values to be assigned the field in the supplied data reader must be null or not initialized.</remarks>
    Private Function SaveChangedBuildInsertQueryCopyFieldValue( _
                ByVal oDataReader As OleDbDataReader _
                , ByVal i As Integer _
                , ByVal fieldId As MEvDataRecord.EFieldId _
                , ByVal originalRecord As MEvDataRecord _
                , ByVal newIdleElapsedTime As TimeSpan _
                , ByVal newRunElapsedTime As TimeSpan _
                , ByVal ud As EditingUserAndDate _
                , ByRef value As String _
    ) As Boolean
        If (oDataReader Is Nothing) _
        Then
            Return False
        End If

        Try
            Select Case fieldId
                ' Values are read with typed getters. A null or differently typed value throws
                ' and reaches the catch, which returns False so that the column is omitted
                ' from the copy.
                ' The copy gets its own Id from the table: the original's Id would clash with
                ' it, and the replace update selects the original by Id.
                Case MEvDataRecord.EFieldId.Id
                    Return False
                Case MEvDataRecord.EFieldId.SerialNumber
                    ' The serial number is copied unchanged. GetStart, GetMarks and the re-read
                    ' after saving find the current version through it.
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.CurrentIdentifierObjectId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.CurrentIdentifierObjectName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.CurrentIdentifierCycleNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.CurrentIdentifierCycleStartSerialNumber
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.PreviousCurrentIdentifierObjectId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.PreviousCurrentIdentifierObjectName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.PreviousDateTimeStamp
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.PreviousCurrentIdentifierCycleNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ConnectionId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.PreviousCurrentIdentifierCycleStartSerialNumber
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.EndSerialNumber
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.DateTimeStamp
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.DateOnly
                    value = SQLDateOnly(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.TimeOnly
                    value = SQLTimeOnly(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.DataItemNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ActionStatusConditionText
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.AlarmMessageId
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.AlarmText
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.AlarmNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdentifierObjectName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.DataItemName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.DataItemLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ValueRoleName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.IdObjectCycleNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdentifierObjectCycleStartSerialNumber
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ValueRoleId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ValueTypeName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.IdentifierObjectTypeId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdentifierObjectTypeName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarFloatName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.VarFloatLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarFloatValue
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarFloatUnits
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.UtilizationRoleId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.UtilizationRoleName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ValueStatusId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ValueReason
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.OperatorId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.OperatorName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.OperatorLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.MachineId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.CncName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.CncSerialNumber
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.IdleTimeName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdleTimeValue
                    value = oDataReader.GetDouble(i).ToString
                Case MEvDataRecord.EFieldId.IdleTimeLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.IdleTimeStartTime
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.IdleTimeTotalSeconds
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdleTimeTotalDays
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.IdleTimeFractionOfDay
                    value = SQLTimeOnly(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.SessionExplanation
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarEventValueCsv
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarIntegerName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.VarIntegerLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarIntegerUnits
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarStringName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.VarStringLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.VarStringValue
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ElapsedTimeName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ElapsedTimeValue
                    value = oDataReader.GetDouble(i).ToString
                Case MEvDataRecord.EFieldId.ElapsedTimeLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ElapsedTimeStartTime
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ElapsedTimeTotalDays
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay
                    value = SQLTimeOnly(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.VarEventTimeStamp
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.VarEventName
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.VarEventLabel
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.StartSerialNumber
                    ' A null start serial number is filled with the original record's Id.
                    If (oDataReader.IsDBNull(i)) _
                    Then
                        value = originalRecord.Id.ToString
                    Else
                        value = oDataReader.GetInt32(i).ToString
                    End If
                Case MEvDataRecord.EFieldId.IsCurrent
                    ' The copy is written with IsCurrent and Shadowed both False.
                    value = SQLBoolean(False)
                ' One more than the original's version, so the copy counts as edited
                ' (EEditedFilter.CurrentEdited tests RecordVersion > 1).
                Case MEvDataRecord.EFieldId.RecordVersion
                    value = (oDataReader.GetInt32(i) + 1).ToString
                Case MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalSeconds
                    ' The NextIdle columns take the idle span the builder computed, as total
                    ' seconds, whole days and time-of-day part. Example: 900 seconds give 900, 0
                    ' and 00:15:00.
                    value = newIdleElapsedTime.TotalSeconds.ToString
                Case MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalDays
                    value = newIdleElapsedTime.Days.ToString
                Case MEvDataRecord.EFieldId.NextIdleElapsedTimeFractionOfDay
                    value = SQLTimeOnly(DateTime.Today.Add(newIdleElapsedTime))
                Case MEvDataRecord.EFieldId.Shadowed
                    value = SQLBoolean(False)
                Case MEvDataRecord.EFieldId.GoodPartsThisCycle
                    ' Good parts and the update counters start from zero on the copy instead of
                    ' being copied.
                    value = "0"
                Case MEvDataRecord.EFieldId.ActualSeconds
                    value = "0"
                Case MEvDataRecord.EFieldId.TotalSecondsSinceLastUpdate
                    value = "0"
                Case MEvDataRecord.EFieldId.TotalSecondsUntilNextUpdate
                    value = SQLTimeOnly(TimeSerial(0, 0, 0))
                Case MEvDataRecord.EFieldId.EditId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.EditEndId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.EventValueChoice
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.VarIntegerUiType
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.EditedIdentifierObjectName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.EditedIdentifierObjectCycleStartSerialNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.EditedIdentifierObjectCycleNumber
                    ' The edited cycle number is one above the stored value.
                    value = (oDataReader.GetInt32(i) + 1).ToString
                Case MEvDataRecord.EFieldId.EditedIdentifierObjectNumber
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.BadPartsThisCycle
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.NominalSeconds
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.EditedValueRoleId
                    ' For state ends and session closes, this column receives the run span passed
                    ' in, which every builder here passes as zero; other roles get 0.
                    Select Case originalRecord.Value.RoleId
                        Case MEvConstants.EMEvValueRoleId.StateEndElapsedTime, MEvConstants.EMEvValueRoleId.SessionClose
                            value = newRunElapsedTime.TotalSeconds.ToString
                        Case Else
                            value = 0.ToString
                    End Select
                ' Each edited time column is nonzero only when the record's utilization role
                ' matches the column, its identifier object is a DNC file and it is a session
                ' close. It then takes the run span, or for the nominal column the record's
                ' nominal cycle time.
                Case MEvDataRecord.EFieldId.EditedProductionCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.Production
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedIdObjectNominalCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.Production
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = originalRecord.IdObjectNominalCycleTimeInSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedInformationProductionCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.Information
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedProductionRunTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.Production
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedInterruptedProductionCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.InterruptedProduction
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedPlannedDowntimeCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.PlannedDowntime
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditedNotScheduledForWorkCycleTime
                    value = 0.ToString
                    Select Case originalRecord.UtilizationRoleId
                        Case MEvConstants.EMEvUtilizationRoleId.NotScheduledForWork
                            Select Case originalRecord.IdentifierObjectTypeId
                                Case MEvConstants.EMEvIdentifierObjectTypeId.DncFile
                                    Select Case originalRecord.Value.RoleId
                                        Case MEvConstants.EMEvValueRoleId.SessionClose
                                            value = newRunElapsedTime.TotalSeconds.ToString
                                    End Select
                            End Select
                    End Select
                Case MEvDataRecord.EFieldId.EditStatusId
                    ' The copy is written as the current version, with the original's Id as
                    ' OriginalId, and carries the editing user and edit time.
                    value = MEvConstants.EMEvEditStatusId.Current.ToString("d")
                Case MEvDataRecord.EFieldId.EditStatus
                    value = SQLQuote(MEvConstants.EMEvEditStatusId.Current.ToString)
                Case MEvDataRecord.EFieldId.OriginalId
                    value = originalRecord.Id.ToString
                Case MEvDataRecord.EFieldId.EditedByUserId
                    value = SQLQuote(ud.User.Id.ToString)
                Case MEvDataRecord.EFieldId.EditedByUserName
                    value = SQLQuote(ud.User.Name)
                Case MEvDataRecord.EFieldId.EditedTimeStamp
                    value = SQLDateTime(ud.EditTimestamp)
                ' The other columns that ReadFromDataRecord reads back keep the original's value, so
                ' the copy reads back as the original does: GetStart and GetMarks need its ValueTypeId,
                ' and the charts its adjusted idle and run.
                Case MEvDataRecord.EFieldId.ValueTypeId _
                    , MEvDataRecord.EFieldId.ValueListNumber _
                    , MEvDataRecord.EFieldId.ValueValueId _
                    , MEvDataRecord.EFieldId.ValueDataStatusId _
                    , MEvDataRecord.EFieldId.ValueDataTypeId _
                    , MEvDataRecord.EFieldId.ValueDataAsInteger _
                    , MEvDataRecord.EFieldId.GroupNumber _
                    , MEvDataRecord.EFieldId.WorkstationId _
                    , MEvDataRecord.EFieldId.ProgramId _
                    , MEvDataRecord.EFieldId.SequenceNumber _
                    , MEvDataRecord.EFieldId.IdentifierStatusId _
                    , MEvDataRecord.EFieldId.ItemDataStatusId _
                    , MEvDataRecord.EFieldId.ItemDataTypeId _
                    , MEvDataRecord.EFieldId.ItemDataAsInteger _
                    , MEvDataRecord.EFieldId.DateTimeStampSourceId _
                    , MEvDataRecord.EFieldId.SortPosition _
                    , MEvDataRecord.EFieldId.IdleAdjustValue _
                    , MEvDataRecord.EFieldId.IdleAdjustSeconds _
                    , MEvDataRecord.EFieldId.IdleAdjustDays _
                    , MEvDataRecord.EFieldId.RunAdjustValue _
                    , MEvDataRecord.EFieldId.RunAdjustSeconds _
                    , MEvDataRecord.EFieldId.RunAdjustDays _
                    , MEvDataRecord.EFieldId.IdObjectPartsPerCycle _
                    , MEvDataRecord.EFieldId.IdObjectNominalCycleTimeInSeconds _
                    , MEvDataRecord.EFieldId.DataItemTypeId _
                    , MEvDataRecord.EFieldId.ConnectionDataItemCode _
                    , MEvDataRecord.EFieldId.TotalPartsThisCycle _
                    , MEvDataRecord.EFieldId.BadPartsNominalSeconds _
                    , MEvDataRecord.EFieldId.ActualEndCycleSeconds _
                    , MEvDataRecord.EFieldId.ActualProductionSeconds _
                    , MEvDataRecord.EFieldId.NominalProductionSeconds _
                    , MEvDataRecord.EFieldId.InformationElapsedSeconds _
                    , MEvDataRecord.EFieldId.ProductionElapsedSeconds _
                    , MEvDataRecord.EFieldId.InterruptElapsedSeconds _
                    , MEvDataRecord.EFieldId.PlannedBreakElapsedSeconds _
                    , MEvDataRecord.EFieldId.NotScheduledElapsedSeconds _
                    , MEvDataRecord.EFieldId.EditSourceRecordId _
                    , MEvDataRecord.EFieldId.SuppressedByUserId
                    value = oDataReader.GetInt32(i).ToString
                Case MEvDataRecord.EFieldId.ConnectionName _
                    , MEvDataRecord.EFieldId.GroupName _
                    , MEvDataRecord.EFieldId.WorkstationName _
                    , MEvDataRecord.EFieldId.ProgramName _
                    , MEvDataRecord.EFieldId.RawData _
                    , MEvDataRecord.EFieldId.IdentifierName _
                    , MEvDataRecord.EFieldId.IdentifierValue _
                    , MEvDataRecord.EFieldId.IdentifierObjectType _
                    , MEvDataRecord.EFieldId.IdentifierObjectId _
                    , MEvDataRecord.EFieldId.IdentifierObjectVersion _
                    , MEvDataRecord.EFieldId.IdentifierStatusDescription _
                    , MEvDataRecord.EFieldId.ValueListName _
                    , MEvDataRecord.EFieldId.ValueValueLabel _
                    , MEvDataRecord.EFieldId.ValueDescription _
                    , MEvDataRecord.EFieldId.ValueValueUniqueId _
                    , MEvDataRecord.EFieldId.ValueStatusDescription _
                    , MEvDataRecord.EFieldId.ValueDataStatusDescription _
                    , MEvDataRecord.EFieldId.ValueDataDescription _
                    , MEvDataRecord.EFieldId.ValueDataTypeName _
                    , MEvDataRecord.EFieldId.ValueDataAsText _
                    , MEvDataRecord.EFieldId.ValueExtraData _
                    , MEvDataRecord.EFieldId.ItemDataStatusDescription _
                    , MEvDataRecord.EFieldId.ItemDataDescription _
                    , MEvDataRecord.EFieldId.ItemDataTypeName _
                    , MEvDataRecord.EFieldId.ItemDataAsText _
                    , MEvDataRecord.EFieldId.DateTimeStampSourceDescription _
                    , MEvDataRecord.EFieldId.EditStatusDescription _
                    , MEvDataRecord.EFieldId.SuppressedByUserName
                    value = SQLQuote(oDataReader.GetString(i))
                Case MEvDataRecord.EFieldId.ValueDataAsFloat _
                    , MEvDataRecord.EFieldId.ItemDataAsFloat
                    value = oDataReader.GetDouble(i).ToString
                Case MEvDataRecord.EFieldId.ProgramStartTime _
                    , MEvDataRecord.EFieldId.RecordDateTimeStamp _
                    , MEvDataRecord.EFieldId.IdleAdjustDayFraction _
                    , MEvDataRecord.EFieldId.RunAdjustDayFraction _
                    , MEvDataRecord.EFieldId.EditedDate _
                    , MEvDataRecord.EFieldId.SuppressedDate
                    value = SQLDateTime(oDataReader.GetDateTime(i))
                Case MEvDataRecord.EFieldId.IdleIsAdjusted _
                    , MEvDataRecord.EFieldId.RunIsAdjusted
                    value = SQLBoolean(oDataReader.GetBoolean(i))
                Case MEvDataRecord.EFieldId.UserId _
                    , MEvDataRecord.EFieldId.UserName _
                    , MEvDataRecord.EFieldId.EditTimeStamp
                    ' These user and edit-time columns are the ones MarkRecordAsReplaced sets on
                    ' the original; the copy leaves them out.
                    Return False
                Case MEvDataRecord.EFieldId.Undefined
                    Return False
                ' Any other field, one that the record reader does not read back, is left out of
                ' the copy.
                Case Else
                    Return False
            End Select

            ' Reaching this point means a value was produced. Any read failure, such as a null or
            ' differently typed column, ends in the catch and gives False.
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    '
    '
    '
    Private Function IsRecordModifyingFieldEnd(ByVal enmField As MEvDataRecord.EFieldId, ByVal uv As MEvHistoryListItem.UpdatedValues) As Boolean

        ' Names the columns that an end-record edit rewrites, so they are written even when null
        ' in the stored row. Bookkeeping columns always count. After them, only the first kind of
        ' change present is checked, in this order: start time, next idle start, end time, mark
        ' time, bad parts. Exit Function returns the default False for any column outside that
        ' kind.
        Select Case enmField
            Case MEvDataRecord.EFieldId.StartSerialNumber _
                , MEvDataRecord.EFieldId.IsCurrent _
                , MEvDataRecord.EFieldId.RecordVersion _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalSeconds _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalDays _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeFractionOfDay _
                , MEvDataRecord.EFieldId.EditedIdentifierObjectCycleNumber _
                , MEvDataRecord.EFieldId.EditStatusId _
                , MEvDataRecord.EFieldId.EditStatus _
                , MEvDataRecord.EFieldId.OriginalId _
                , MEvDataRecord.EFieldId.EditedByUserId _
                , MEvDataRecord.EFieldId.EditedByUserName _
                , MEvDataRecord.EFieldId.EditedTimeStamp

                Return True

        End Select

        ' A start time change rewrites both the idle and the run columns, because the start time
        ' is where the idle span ends and the run begins.
        If uv.HasChange(PendingChange.EChangeId.StartTime) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.IdleTimeStartTime _
                    , MEvDataRecord.EFieldId.IdleTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.IdleTimeTotalDays _
                    , MEvDataRecord.EFieldId.IdleTimeTotalSeconds _
                    , MEvDataRecord.EFieldId.ElapsedTimeStartTime _
                    , MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalDays _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds
                    Return True
            End Select
            Exit Function
        End If

        If uv.HasChange(PendingChange.EChangeId.NextIdleStart) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.IdleTimeStartTime _
                    , MEvDataRecord.EFieldId.IdleTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.IdleTimeTotalDays _
                    , MEvDataRecord.EFieldId.IdleTimeTotalSeconds

                    Return True

            End Select
            Exit Function
        End If

        If uv.HasChange(PendingChange.EChangeId.EndTime) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.DateTimeStamp, MEvDataRecord.EFieldId.DateOnly, MEvDataRecord.EFieldId.TimeOnly, MEvDataRecord.EFieldId.IdleTimeStartTime, MEvDataRecord.EFieldId.IdleTimeFractionOfDay, MEvDataRecord.EFieldId.IdleTimeTotalDays, MEvDataRecord.EFieldId.IdleTimeTotalSeconds

            End Select
        Else
            ' A mark time change is considered only when there is no end time change, and bad
            ' parts only when neither is present.
            If uv.HasChange(PendingChange.EChangeId.MarkTime) Then
                Select Case enmField
                    Case MEvDataRecord.EFieldId.DateTimeStamp, MEvDataRecord.EFieldId.DateOnly, MEvDataRecord.EFieldId.TimeOnly, MEvDataRecord.EFieldId.ElapsedTimeStartTime, MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay, MEvDataRecord.EFieldId.ElapsedTimeTotalDays, MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds

                        Return True

                End Select
                Exit Function
            End If
            If uv.HasChange(PendingChange.EChangeId.BadParts) Then
                Select Case enmField
                    Case MEvDataRecord.EFieldId.BadPartsThisCycle, MEvDataRecord.EFieldId.NominalSeconds


                        Return True

                End Select
            End If
        End If

        Return False
    End Function

#End Region

#Region "Mark Record"

    ''' <summary>
    ''' Builds the INSERT for an edited mark record, walking the columns as the end-record builder
    ''' does. Only the stamp and run columns are recomputed: the stamp from the new or stored mark
    ''' time, the run start from the new or stored start time, and the run span from both. Every
    ''' other column goes to the copy helper with zero spans, so idle columns are copied and the
    ''' NextIdle columns get zero.
    ''' </summary>
    Private Function SaveChangedBuildInsertQueryMark( _
                ByVal oCommand As OleDbCommand _
                , ByVal originalRecord As MEvDataRecord _
                , ByVal uv As MEvHistoryListItem.UpdatedValues _
                , ByVal ud As EditingUserAndDate _
                , ByRef newQuery As String _
            ) As Boolean
        '
        Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
            If Not (oDataReader.HasRows) Then
                Return False
            End If
            If Not (oDataReader.Read()) Then
                Return False
            End If
            '
            ' get the original mark time
            '
            Dim dtmTimeStamp As Date = Nothing
            Dim dtmStartTime As Date = Nothing
            Dim tsRunElapsedTime As TimeSpan = Nothing

            '
            ' build insert query in two parts
            ' 1. field names
            ' 2. field values
            '
            Dim bFirst As Boolean = False
            Dim strInsertFields As New StringBuilder
            Dim strInsertValues As New StringBuilder

            For iField As Integer = 0 To (oDataReader.FieldCount() - 1)
                Dim bIsDBNull As Boolean = oDataReader.IsDBNull(iField)
                Dim strFieldName As String = oDataReader.GetName(iField)
                Try

                    Dim oField As MEvDataRecord.EFieldId = [Enum].Parse(GetType(MEvDataRecord.EFieldId), strFieldName, True)
                    Dim bSelect As Boolean = True
                    Dim strFieldNewValue As String = ""
                    ' As in the end-record builder, null columns are skipped unless the edit
                    ' rewrites them.
                    If Not (bIsDBNull) _
                        Or IsRecordModifyingFieldMark(oField, uv) _
                    Then
                        Select Case oField
                            Case MEvDataRecord.EFieldId.DateTimeStamp
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.MarkTime, dtmTimeStamp) Then
                                    If Not uv.GetNewTimestamp(PendingChange.EChangeId.MarkTime, dtmTimeStamp) Then
                                        dtmTimeStamp = oDataReader.GetDateTime(iField)
                                    End If
                                End If
                                strFieldNewValue = SQLDateTime(dtmTimeStamp)
                            Case MEvDataRecord.EFieldId.DateOnly
                                strFieldNewValue = SQLDateOnly(dtmTimeStamp)
                            Case MEvDataRecord.EFieldId.TimeOnly
                                strFieldNewValue = SQLTimeOnly(dtmTimeStamp)
                            Case MEvDataRecord.EFieldId.ElapsedTimeStartTime
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.StartTime, dtmStartTime) Then
                                    dtmStartTime = oDataReader.GetDateTime(iField)
                                End If
                                ' Run span = mark stamp minus start. Example: mark
                                ' 11:10 and start 10:40 give 1800 s. DateTimeStamp must come before
                                ' ElapsedTimeStartTime in the row for this to use the new stamp.
                                tsRunElapsedTime = dtmTimeStamp.Subtract(dtmStartTime)
                                strFieldNewValue = SQLDateTime(dtmStartTime)
                            Case MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds
                                strFieldNewValue = tsRunElapsedTime.TotalSeconds.ToString
                            Case MEvDataRecord.EFieldId.ElapsedTimeTotalDays
                                strFieldNewValue = tsRunElapsedTime.Days.ToString
                            Case MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay
                                strFieldNewValue = SQLTimeOnly(DateTime.Today.Add(tsRunElapsedTime))

                            Case Else
                                bSelect = SaveChangedBuildInsertQueryCopyFieldValue( _
                                        oDataReader _
                                        , iField _
                                        , oField _
                                        , originalRecord _
                                        , TimeSpan.Zero _
                                        , TimeSpan.Zero _
                                        , ud _
                                        , strFieldNewValue _
                                    )

                        End Select


                        If bSelect _
                        Then
                            If bFirst _
                            Then
                                strInsertFields.Append(", ")
                                strInsertValues.Append(", ")
                            End If
                            bFirst = True
                            strInsertFields.Append(SQLDelimit(oField.ToString))
                            strInsertValues.Append(strFieldNewValue)
                            Debug.Print(oField.ToString("d") & ":" & oField.ToString & " = " & strFieldNewValue)
                        End If
                    End If
                Catch ex As Exception
                    Debug.Print("Field: " & strFieldName & ": " & ex.Message)
                End Try
            Next

            newQuery = "INSERT INTO " _
                & SQLDelimit(TableName) _
                & vbCrLf & "(" _
                & strInsertFields.ToString() _
                & ")" _
                & vbCrLf & "VALUES (" _
                & strInsertValues.ToString() _
                & ")"
            Return True


        End Using

        Return False
    End Function

    ''' <summary>
    ''' Start time takes precedence over mark time: when both changed, only the run columns count as
    ''' rewritten, not the stamp columns.
    ''' </summary>
    Private Function IsRecordModifyingFieldMark(ByVal enmField As MEvDataRecord.EFieldId, ByVal uv As MEvHistoryListItem.UpdatedValues) As Boolean

        Select Case enmField
            Case MEvDataRecord.EFieldId.StartSerialNumber _
                , MEvDataRecord.EFieldId.IsCurrent _
                , MEvDataRecord.EFieldId.RecordVersion _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalSeconds _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalDays _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeFractionOfDay _
                , MEvDataRecord.EFieldId.EditedIdentifierObjectCycleNumber _
                , MEvDataRecord.EFieldId.EditStatusId _
                , MEvDataRecord.EFieldId.EditStatus _
                , MEvDataRecord.EFieldId.OriginalId _
                , MEvDataRecord.EFieldId.EditedByUserId _
                , MEvDataRecord.EFieldId.EditedByUserName _
                , MEvDataRecord.EFieldId.EditedTimeStamp

                Return True

        End Select

        If uv.HasChange(PendingChange.EChangeId.StartTime) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.ElapsedTimeStartTime _
                    , MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalDays _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds
                    Return True
            End Select
        ElseIf uv.HasChange(PendingChange.EChangeId.MarkTime) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.DateTimeStamp _
                    , MEvDataRecord.EFieldId.DateOnly _
                    , MEvDataRecord.EFieldId.TimeOnly _
                    , MEvDataRecord.EFieldId.ElapsedTimeStartTime _
                    , MEvDataRecord.EFieldId.ElapsedTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalDays _
                    , MEvDataRecord.EFieldId.ElapsedTimeTotalSeconds

                    Return True

            End Select
        End If

        Return False
    End Function

#End Region

    Private Function SaveChangedBuildInsertQueryStart( _
        ByVal oCommand As OleDbCommand _
        , ByVal originalRecord As MEvDataRecord _
        , ByVal uv As MEvHistoryListItem.UpdatedValues _
        , ByVal ud As EditingUserAndDate _
        , ByRef newQuery As String _
    ) As Boolean
        ' Same scheme for a start record. DateTimeStamp and ElapsedTimeStartTime both take the
        ' start time, and the idle columns take the next idle start.
        Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
            If Not (oDataReader.HasRows) Then
                Return False
            End If
            If Not (oDataReader.Read()) Then
                Return False
            End If
            '
            ' get the original start time
            '
            Dim dtmStartTime As Date = Nothing
            Dim dtmNextIdleStart As Date = Nothing
            Dim tsNextIdleElapsedTime As TimeSpan = Nothing

            '
            ' build insert query in two parts
            ' 1. field names
            ' 2. field values
            '
            Dim bFirst As Boolean = False
            Dim strInsertFields As New StringBuilder
            Dim strInsertValues As New StringBuilder
            Dim defaultEndCycleReasonUsed As Boolean = False

            For iField As Integer = 0 To (oDataReader.FieldCount() - 1)
                Dim bIsDBNull As Boolean = oDataReader.IsDBNull(iField)
                Dim strFieldName As String = oDataReader.GetName(iField)
                Try

                    Dim oField As MEvDataRecord.EFieldId = [Enum].Parse(GetType(MEvDataRecord.EFieldId), strFieldName, True)
                    Dim bSelect As Boolean = True
                    Dim strFieldNewValue As String = ""
                    Dim bNoMapping As Boolean = False
                    If Not (bIsDBNull) _
                    Or IsRecordModifyingFieldStart(oField, uv) _
                    Then
                        Select Case oField
                            Case MEvDataRecord.EFieldId.DateTimeStamp
                                ' Without a new start time the stored stamp is kept and
                                ' defaultEndCycleReasonUsed is set, so status and reason are
                                ' copied. A new start time resets the status to Normal and the
                                ' reason to NULL.
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.StartTime, dtmStartTime) Then
                                    dtmStartTime = oDataReader.GetDateTime(iField)
                                    defaultEndCycleReasonUsed = True
                                End If
                                strFieldNewValue = SQLDateTime(dtmStartTime)
                            Case MEvDataRecord.EFieldId.DateOnly
                                strFieldNewValue = SQLDateOnly(dtmStartTime)
                            Case MEvDataRecord.EFieldId.TimeOnly
                                strFieldNewValue = SQLTimeOnly(dtmStartTime)
                            Case MEvDataRecord.EFieldId.ElapsedTimeStartTime
                                strFieldNewValue = SQLDateTime(dtmStartTime)
                            Case MEvDataRecord.EFieldId.IdleTimeStartTime
                                If Not uv.GetNewTimestamp(PendingChange.EChangeId.NextIdleStart, dtmNextIdleStart) Then
                                    dtmNextIdleStart = oDataReader.GetDateTime(iField)
                                End If
                                ' Idle span = start minus next idle start; for example, a start of
                                ' 10:40 and an idle start of 10:15 give 1500 seconds.
                                ' DateTimeStamp must come before IdleTimeStartTime in the row, or
                                ' the start time is not yet known here.
                                tsNextIdleElapsedTime = dtmStartTime.Subtract(dtmNextIdleStart)
                                strFieldNewValue = SQLDateTime(dtmNextIdleStart)
                            Case MEvDataRecord.EFieldId.IdleTimeTotalSeconds
                                strFieldNewValue = tsNextIdleElapsedTime.TotalSeconds.ToString
                            Case MEvDataRecord.EFieldId.IdleTimeTotalDays
                                strFieldNewValue = tsNextIdleElapsedTime.Days.ToString
                            Case MEvDataRecord.EFieldId.IdleTimeFractionOfDay
                                strFieldNewValue = SQLTimeOnly(DateTime.Today.Add(tsNextIdleElapsedTime))

                            Case MEvDataRecord.EFieldId.ValueStatusId
                                If defaultEndCycleReasonUsed Then
                                    bNoMapping = True
                                Else
                                    strFieldNewValue = MEvConstants.EMEvValueStatusId.Normal.ToString("d")
                                End If

                            Case MEvDataRecord.EFieldId.ValueReason
                                If defaultEndCycleReasonUsed Then
                                    bNoMapping = True
                                Else
                                    strFieldNewValue = "NULL"
                                End If

                            Case Else
                                bNoMapping = True
                        End Select

                        If bNoMapping Then
                            ' The next idle span is passed for the NextIdle columns, and the run
                            ' span as zero.
                            bSelect = SaveChangedBuildInsertQueryCopyFieldValue( _
                                    oDataReader _
                                    , iField _
                                    , oField _
                                    , originalRecord _
                                    , tsNextIdleElapsedTime _
                                    , TimeSpan.Zero _
                                    , ud _
                                    , strFieldNewValue _
                                )

                        End If


                        If bSelect _
                        Then
                            If bFirst _
                            Then
                                strInsertFields.Append(", ")
                                strInsertValues.Append(", ")
                            End If
                            bFirst = True
                            strInsertFields.Append(SQLDelimit(oField.ToString))
                            strInsertValues.Append(strFieldNewValue)
                            Debug.Print(oField.ToString("d") & ":" & oField.ToString & " = " & strFieldNewValue)
                        End If
                    End If
                Catch ex As Exception
                    Debug.Print("Field: " & strFieldName & ": " & ex.Message)
                End Try
            Next

            newQuery = "INSERT INTO " _
                & SQLDelimit(TableName) _
                & vbCrLf & "(" _
                & strInsertFields.ToString() _
                & ")" _
                & vbCrLf & "VALUES (" _
                & strInsertValues.ToString() _
                & ")"
            Return True


        End Using

        Return False
    End Function

    ''' <summary>
    ''' A start time change rewrites the stamp and idle columns, while a next idle start change
    ''' rewrites only the idle columns. Bookkeeping columns always count.
    ''' </summary>
    Private Function IsRecordModifyingFieldStart(ByVal enmField As MEvDataRecord.EFieldId, ByVal uv As MEvHistoryListItem.UpdatedValues) As Boolean

        Select Case enmField
            Case MEvDataRecord.EFieldId.StartSerialNumber _
                , MEvDataRecord.EFieldId.IsCurrent _
                , MEvDataRecord.EFieldId.RecordVersion _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalSeconds _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeTotalDays _
                , MEvDataRecord.EFieldId.NextIdleElapsedTimeFractionOfDay _
                , MEvDataRecord.EFieldId.EditedIdentifierObjectCycleNumber _
                , MEvDataRecord.EFieldId.EditStatusId _
                , MEvDataRecord.EFieldId.EditStatus _
                , MEvDataRecord.EFieldId.OriginalId _
                , MEvDataRecord.EFieldId.EditedByUserId _
                , MEvDataRecord.EFieldId.EditedByUserName _
                , MEvDataRecord.EFieldId.EditedTimeStamp

                Return True

        End Select

        If uv.HasChange(PendingChange.EChangeId.StartTime) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.DateTimeStamp _
                    , MEvDataRecord.EFieldId.DateOnly _
                    , MEvDataRecord.EFieldId.TimeOnly _
                    , MEvDataRecord.EFieldId.IdleTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.IdleTimeStartTime _
                    , MEvDataRecord.EFieldId.IdleTimeTotalDays _
                    , MEvDataRecord.EFieldId.IdleTimeTotalSeconds
                    Return True
            End Select
            Exit Function
        End If

        If uv.HasChange(PendingChange.EChangeId.NextIdleStart) Then
            Select Case enmField
                Case MEvDataRecord.EFieldId.IdleTimeStartTime _
                    , MEvDataRecord.EFieldId.IdleTimeFractionOfDay _
                    , MEvDataRecord.EFieldId.IdleTimeTotalDays _
                    , MEvDataRecord.EFieldId.IdleTimeTotalSeconds

                    Return True

            End Select
            Exit Function
        End If

        Return False
    End Function
    '
    '
    '
    Private Sub MarkRecordAsReplaced( _
        ByVal oCnn As OleDbConnection _
        , ByVal originalRecord As MEvDataRecord _
        , ByVal ud As EditingUserAndDate _
    )
        '
        ' validate the input parameters
        '
        If (oCnn Is Nothing) _
        Then
            ' Missing arguments throw, and the caller's catch shows the error to the user.
            Throw New ArgumentNullException("oCnn", "expected reference to DB connection")
        End If
        If (originalRecord Is Nothing) _
        Then
            Throw New ArgumentNullException("originalRecord", "expected reference to machine event data record to modify")
        End If
        If (ud Is Nothing) Then
            Throw New ArgumentNullException("ud", "expected reference to editing user and date")
        End If
        '
        ' build assignment list
        '
        Dim strSetList As New StringBuilder
        Dim bFirst As Boolean = False
        ' Walks every EFieldId member and keeps five of them: EditStatus set to the quoted name
        ' Replaced, EditStatusId set to its number, EditTimeStamp, and UserName and UserId from
        ' the editing user. The SET list follows the enum's member order.
        For Each ef As MEvDataRecord.EFieldId In [Enum].GetValues(GetType(MEvDataRecord.EFieldId))
            Dim bSelect As Boolean = True
            Dim strFieldNewValue As String = ""
            Select Case ef
                Case MEvDataRecord.EFieldId.EditStatus
                    strFieldNewValue = SQLQuote(MEvConstants.EMEvEditStatusId.Replaced.ToString)
                Case MEvDataRecord.EFieldId.EditStatusId
                    strFieldNewValue = MEvConstants.EMEvEditStatusId.Replaced.ToString("d")
                Case MEvDataRecord.EFieldId.EditTimeStamp
                    strFieldNewValue = SQLDateTime(ud.EditTimestamp)
                Case MEvDataRecord.EFieldId.UserName
                    strFieldNewValue = SQLQuote(ud.User.Name)
                Case MEvDataRecord.EFieldId.UserId
                    strFieldNewValue = ud.User.Id.ToString
                Case Else
                    bSelect = False
            End Select
            If bSelect _
            Then
                If bFirst _
                Then
                    strSetList.Append("," & vbCrLf & vbTab)
                End If
                strSetList.Append(SQLDelimit(ef.ToString) & " = " & strFieldNewValue)
                bFirst = True
            End If
        Next

        '
        ' mark the old record as replaced
        '

        Dim strSQLLogReplace As String = "UPDATE " _
        & SQLDelimit(TableName) _
        & vbCrLf & "SET " _
        & strSetList.ToString() _
        & vbCrLf & "WHERE " _
        & SQLDelimit(MEvDataRecord.EFieldId.Id.ToString) _
        & " = " & originalRecord.Id

        Try
            Dim oCommand As OleDbCommand = oCnn.CreateCommand()
            oCommand.CommandText = strSQLLogReplace
            Try
                ' Errors are shown but not rethrown, so the caller goes on to the re-read as if
                ' the mark had succeeded.
                oCommand.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & vbCrLf & strSQLLogReplace)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    '
    '
    '
    Private Class Shift

        ''' <summary>
        ''' The field defaults are placeholders: the constructor sets the filter and the report
        ''' range, and Initialize sets the first shift window.
        ''' </summary>
        Private m_Filter As ChartFilter = Nothing
        Private m_ReportStart As Date = DateTime.Now
        Private m_ReportEnd As Date = DateTime.Now
        Private m_CurrentDate As Date = DateTime.Now.Date
        Private m_ShiftStart As Date = DateTime.Now
        Private m_ShiftEnd As Date = DateTime.Now
        Private m_ShiftLength As TimeSpan = TimeSpan.FromSeconds(0.0)

        ''' <summary>
        ''' The parameterless constructor throws, so instances come only from Create.
        ''' </summary>
        Private Sub New()
            Throw New ArgumentException("Creating a Shift object requires supplying a ChartFilter reference")
        End Sub

        Private Sub New(ByVal oFilter As ChartFilter, ByVal dtmReportStart As Date, ByVal dtmReportEnd As Date)
            Filter = oFilter
            ReportStart = dtmReportStart
            ReportEnd = dtmReportEnd
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Create rejects a Nothing filter with an ArgumentException before building.
        ''' </summary>
        Public Shared Function Create(ByVal oFilter As ChartFilter, ByVal dtmReportStart As Date, ByVal dtmReportEnd As Date) As MEvDataRecords.Shift
            If (oFilter Is Nothing) Then
                Throw New ArgumentException("Creating a Shift object requires supplying a ChartFilter reference")
            End If
            Return New Shift(oFilter, dtmReportStart, dtmReportEnd)
        End Function

        ''' <summary>
        ''' Places the first shift on the report start's date, using the filter's shift times. With
        ''' start and end across midnight and a report start on day D, 22:00–06:00 gives D-1 22:00
        ''' to D 06:00. Without crossing midnight, 08:00–16:00 gives D 08:00 to D 16:00. With only a
        ''' start, the shift runs to the next midnight. With only an end, it runs from midnight to
        ''' the end. With neither, it covers the whole day.
        ''' </summary>
        Public Sub Initialize()
            CurrentDate = ReportStart.Date

            If Filter.EnabledTimeShiftStart Then
                If Filter.EnabledTimeShiftEnd Then
                    If Filter.TimeShiftSpansMidnight Then
                        ShiftEnd = CurrentDate.Add(Filter.TimeShiftEnd.TimeOfDay)

                        ' CurrentDate moves back with the shift start, so it follows the day on
                        ' which the shift begins.
                        CurrentDate = CurrentDate.Add(TimeSpan.FromDays(-1.0))
                        ShiftStart = CurrentDate.Add(Filter.TimeShiftStart.TimeOfDay)
                    Else
                        ShiftStart = CurrentDate.Add(Filter.TimeShiftStart.TimeOfDay)
                        ShiftEnd = CurrentDate.Add(Filter.TimeShiftEnd.TimeOfDay)
                    End If
                Else
                    ShiftStart = CurrentDate.Add(Filter.TimeShiftStart.TimeOfDay)
                    ShiftEnd = CurrentDate.Add(TimeSpan.FromDays(1.0))
                End If
            Else
                If Filter.EnabledTimeShiftEnd Then
                    ShiftStart = CurrentDate
                    ShiftEnd = CurrentDate.Add(Filter.TimeShiftEnd.TimeOfDay)
                Else
                    ShiftStart = CurrentDate
                    ShiftEnd = CurrentDate.Add(TimeSpan.FromDays(1.0))
                End If
            End If

            ' ShiftLength is the window's duration; for example, 22:00–06:00 across midnight gives
            ' 8 hours.
            ShiftLength = ShiftEnd.Subtract(ShiftStart)
        End Sub

        ''' <summary>
        ''' One day, which GetNextShift adds to the date and to both ends of the window.
        ''' </summary>
        Dim tsOneDay As TimeSpan = TimeSpan.FromDays(1.0)
        ''' <summary>
        ''' Returns false once we are done with all the shifts
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNextShift() As Boolean
            ' Moves the whole window forward by one day and reports whether the new start is still
            ' before the report end. Example: with a report end of D+1 12:00 and a shift of D
            ' 08:00–16:00, the first call gives D+1 08:00 and True, and the second gives D+2 08:00
            ' and False.
            CurrentDate = CurrentDate.Add(tsOneDay)
            ShiftStart = ShiftStart.Add(tsOneDay)
            ShiftEnd = ShiftEnd.Add(tsOneDay)

            Return (ShiftStart < ReportEnd)
        End Function

        Public Property Filter() As ChartFilter
            Get
                Return m_Filter
            End Get
            Private Set(ByVal value As ChartFilter)
                m_Filter = value
            End Set
        End Property

        Private Property CurrentDate() As Date
            Get
                Return m_CurrentDate
            End Get
            Set(ByVal value As Date)
                m_CurrentDate = value
            End Set
        End Property
        Public Property ReportStart() As Date
            Get
                Return m_ReportStart
            End Get
            Private Set(ByVal value As Date)
                m_ReportStart = value
            End Set
        End Property

        Public Property ReportEnd() As Date
            Get
                Return m_ReportEnd
            End Get
            Private Set(ByVal value As Date)
                m_ReportEnd = value
            End Set
        End Property

        ''' <summary>
        ''' The setters are private, so outside this class the window moves only through
        ''' GetNextShift.
        ''' </summary>
        Public Property ShiftStart() As Date
            Get
                Return m_ShiftStart
            End Get
            Private Set(ByVal value As Date)
                m_ShiftStart = value
            End Set
        End Property

        Public Property ShiftEnd() As Date
            Get
                Return m_ShiftEnd
            End Get
            Private Set(ByVal value As Date)
                m_ShiftEnd = value
            End Set
        End Property

        Public Property ShiftLength() As TimeSpan
            Get
                Return m_ShiftLength
            End Get
            Private Set(ByVal value As TimeSpan)
                m_ShiftLength = value
            End Set
        End Property

    End Class
    '
    '
    '
    Public Enum EEditedFilter
        ''' <summary>
        ''' CurrentAll adds no condition; the other two members compare RecordVersion with 1 in
        ''' GetEditedFilterClause.
        ''' </summary>
        CurrentAll
        CurrentEdited
        CurrentOriginal
        ''' <summary>
        ''' ZalvaNix's names for the same filters: unedited records only, edited records only.
        ''' </summary>
        DefaultOnly = CurrentOriginal
        EditedOnly = CurrentEdited
    End Enum

    Private Enum EGetSessionFilterByRoleFromWhereModeId
        ''' <summary>
        ''' Standard filters on the given role only; the other mode also accepts session-open rows
        ''' when the role is session close.
        ''' </summary>
        Standard
        IfSessionEndIncludeSessionStart
    End Enum

    Public Enum BuildSummaryChartType
        PrimaryOnly
        PrimaryPlusSecondary
    End Enum

    Public Interface IUser
        ''' <summary>
        ''' The name and id written into edited copies and onto replaced rows.
        ''' </summary>
        ReadOnly Property Name() As String
        ReadOnly Property Id() As Integer
    End Interface

    ''' <summary>
    ''' Immutable pair of the editing user and the edit time, written into each copy and onto the
    ''' replaced original. Instances come only from Create.
    ''' </summary>
    Public Class EditingUserAndDate
        Public Property User() As IUser
            Get
                Return _user
            End Get
            Private Set(ByVal value As IUser)
                _user = value
            End Set
        End Property
        Private _user As IUser = Nothing

        Public Property EditTimestamp() As Date
            Get
                Return _editTimestamp
            End Get
            Private Set(ByVal value As Date)
                _editTimestamp = value
            End Set
        End Property
        ''' <summary>
        ''' MinValue applies only through the private empty constructor, because Create always sets
        ''' the timestamp.
        ''' </summary>
        Private _editTimestamp As Date = DateTime.MinValue

        Private Sub New()
        End Sub

        Private Sub New(ByVal user As IUser, ByVal editTimestamp As Date)
            Me.User = user
            Me.EditTimestamp = editTimestamp
        End Sub

        Public Shared Function Create(ByVal user As IUser, ByVal editTimestamp As Date) As EditingUserAndDate
            ' A Nothing user is rejected, because the save path reads the user's name and id.
            If (user Is Nothing) _
            Then
                Throw New ArgumentNullException("user")
            End If
            Return New EditingUserAndDate(user, editTimestamp)
        End Function

    End Class
End Class
