' Handles the value-selection and history parts of the main window: picking a session or state
' value in one of two tree views, entering its data text, warning when the chosen session role
' conflicts with the newest history row, and building, caching and updating the history grid. A
' tree-view selection sets CurrentValue, which pushes the value into the shared EventData object,
' then restores that value's data text and refreshes the warning and the submit button. Data text
' is kept per value in a dictionary keyed by the value's Key, so returning to a value shows what
' was stored for it. History grid layouts are cached per machine tool and data item:
' StoreHistoryListView saves the current grid, and SetupHistoryListView either recovers a cached
' layout or builds fresh columns. UpdateHistory keeps at most ten rows, newest first, and
' UpdateWarningMessage reads row 0 as the newest event.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Sf703ToolsCommon.MEvConstants
Imports SfMdi703DbRules

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Private constant data members"
    Private _selectedIdentifier As Dictionary(Of String, Object)
    ''' <summary>
    ''' Indexed by the integer value of a TypeIdEnum member through SelectedIdentifierByTypeId, so
    ''' it must be long enough for the largest defined member or that property throws.
    ''' </summary>
    Private _selectedIdentifierByTypeId() As Object
    ''' <summary>
    ''' Backing field for CurrentValue; assigning through the property instead keeps EventData's
    ''' session and state values in step.
    ''' </summary>
    Private _currentValue As MachineEvent.ValueBase
    ''' <summary>
    ''' Data text per value, keyed by ValueBase.Key and read or written only through the
    ''' CurrentValueData properties.
    ''' </summary>
    Private _currentValueData As Dictionary(Of String, String)
    ''' <summary>
    ''' The event being composed; every handler here dereferences it through EventData, so it must
    ''' be set before any of them runs.
    ''' </summary>
    Private _eventData As MachineEvent.EventData
    ''' <summary>
    ''' Text shown by the error-details button; the last NotifyError or NotifyConnectionFailure call
    ''' wins.
    ''' </summary>
    Private _problemDetails As String
#End Region

#Region "Private data members not used by Object XAML"
    ''' <summary>
    ''' Cached history grid layouts keyed by HistoryListViewData.Key(machine tool, data item);
    ''' filled by StoreHistoryListView and read by GetSelectedHistoryListViewData.
    ''' </summary>
    Private _HistoryListViewDataDictionary As Dictionary(Of String, HistoryListViewData)
    ''' <summary>
    ''' Row cap applied by UpdateHistory after each insert.
    ''' </summary>
    Private Const conHistorySize As Integer = 10
    ''' <summary>
    ''' Reset to False at the start of each UpdateWarningMessage call and set True only for the
    ''' warnings that advise against the proposed session role.
    ''' </summary>
    Private IsEnabledWarnOnSubmit As Boolean
    ''' <summary>
    ''' Reset to False each time SetupFilteredSessionsListView rebuilds its grid.
    ''' </summary>
    Private IsCalculatedFilteredSessionsMarginSize As Boolean
#End Region

    ''' <summary>
    ''' A typeId with no matching TypeIdEnum member, such as one cast from an arbitrary integer,
    ''' reads Nothing and its writes are ignored, so it never indexes the array.
    ''' </summary>
    Private Property SelectedIdentifierByTypeId(ByVal typeId As MachineEvent.IdentifierObjectInterface.TypeIdEnum) As Object
        Get
            If [Enum].IsDefined(GetType(MachineEvent.IdentifierObjectInterface.TypeIdEnum), typeId) Then
                Return _selectedIdentifierByTypeId(CInt(typeId))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            If [Enum].IsDefined(GetType(MachineEvent.IdentifierObjectInterface.TypeIdEnum), typeId) Then
                _selectedIdentifierByTypeId(CInt(typeId)) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saves with the Value rule when the tree loses focus, not on every selection change.
    ''' </summary>
    Private Sub SessionValueTreeView_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.Value)
    End Sub

    ''' <summary>
    ''' The order matters: refilling the data entry area sets CurrentValue, the warning is then
    ''' computed from that value, and the submit button last. Any exception is logged at Failure
    ''' level and swallowed; the end message is logged either way.
    ''' </summary>
    Private Sub SessionValueTreeView_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Const Source As String = "SessionValueTreeView_SelectedItemChanged"

        My.Application.DbRulesWrapper.LogMessage(Source & ": begin", DbRulesWrapper.EMessageLevel.Debug)
        Try
            UpdateDataEntryItemsValueData(SessionValueTreeView.SelectedItem)
            UpdateWarningMessage()
            UpdateSubmitButton()
        Catch ex As Exception
            My.Application.DbRulesWrapper.LogMessage(ex.ToString, DbRulesWrapper.EMessageLevel.Failure)
        Finally
            My.Application.DbRulesWrapper.LogMessage(Source & ": end", DbRulesWrapper.EMessageLevel.ReturnStatus)
        End Try
    End Sub

    ''' <summary>
    ''' Same save as the session tree, so leaving either tree stores the chosen value.
    ''' </summary>
    Private Sub StateValueTreeView_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.Value)
    End Sub

    ''' <summary>
    ''' Same sequence as the session tree handler; a state value makes ProposedSession Nothing, so
    ''' only the empty-history warning can appear.
    ''' </summary>
    Private Sub StateValueTreeView_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Const Source As String = "StateValueTreeView_SelectedItemChanged"

        My.Application.DbRulesWrapper.LogMessage(Source & ": begin", DbRulesWrapper.EMessageLevel.Debug)
        Try
            UpdateDataEntryItemsValueData(StateValueTreeView.SelectedItem)
            UpdateWarningMessage()
            UpdateSubmitButton()
        Catch ex As Exception
            My.Application.DbRulesWrapper.LogMessage(ex.ToString, DbRulesWrapper.EMessageLevel.Failure)
        Finally
            My.Application.DbRulesWrapper.LogMessage(Source & ": end", DbRulesWrapper.EMessageLevel.ReturnStatus)
        End Try
    End Sub

    ''' <summary>
    ''' Hides all four data-entry controls first, so they stay hidden unless the selection is a
    ''' TreeViewItem whose header is a ValueBase with data; only the two-argument overload can show
    ''' them again.
    ''' </summary>
    Private Sub UpdateDataEntryItemsValueData(ByVal obj As Object)
        ValueDataLabel.Visibility = Visibility.Hidden
        ValueDataTextBox.Visibility = Visibility.Hidden
        ValueDataFormatLabel.Visibility = Visibility.Hidden
        ValueDataPicklistComboBox.Visibility = Visibility.Hidden

        If Not obj Is Nothing Then
            Dim tvi As TreeViewItem = TryCast(obj, TreeViewItem)
            If Not tvi Is Nothing Then
                If tvi.HasHeader Then
                    ' Runs for any item with a header, so a header that is not a ValueBase sets
                    ' CurrentValue to Nothing and clears both EventData values.
                    CurrentValue = TryCast(tvi.Header, MachineEvent.ValueBase)
                    Dim v As MachineEvent.ValueBase = CurrentValue
                    If Not v Is Nothing Then
                        If v.HasData Then
                            ' The data recovered from the profile replaces whatever was stored
                            ' under this value's key.
                            Me.CurrentValueData = EventData.RecoverFromProfileValueData(v).ToString
                            Me.UpdateDataEntryItemsValueData(CurrentValue, Me.CurrentValueData)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the proposed CurrentValue with the newest history row. With no history a
    ''' first-event note always shows, with extra advice only for a non-Open session role. With
    ''' history, only session data items are checked: newest Close plus proposed Mark or Close
    ''' warns, and newest Open or Mark plus proposed Open warns. Example: newest row SessionMark and
    ''' the user picks Open gives the already-Opened message and sets IsEnabledWarnOnSubmit; picking
    ''' Close gives no warning.
    ''' </summary>
    Private Sub UpdateWarningMessage()
        Dim WarningVisibility As Visibility = Visibility.Hidden
        Dim WarningMsg As String = ""

        IsEnabledWarnOnSubmit = False
        Dim newestHistoryItem As HistoryItem = Nothing
        Try
            ' GetItemAt(0) throws on an empty list, and the catch turns that into Nothing, the
            ' no-history case.
            newestHistoryItem = TryCast(HistoryListView.Items.GetItemAt(0), HistoryItem)
        Catch ex As Exception
            newestHistoryItem = Nothing
        End Try
        ' Nothing when the current value is a state value or no value is chosen.
        Dim ProposedSession As MachineEvent.SessionValue = TryCast(CurrentValue, MachineEvent.SessionValue)
        If newestHistoryItem Is Nothing Then
            If ProposedSession Is Nothing Then
                WarningMsg = "You are creating the first event since starting " & My.Application.Info.Title
            ElseIf ProposedSession.Role = MachineEvent.SessionValue.RoleEnum.Open Then
                WarningMsg = "You are creating the first event since starting " & My.Application.Info.Title
            Else
                WarningMsg = "You are creating the first event since starting " & My.Application.Info.Title & _
                    ". You may want to create an Open event before creating a " & ProposedSession.Role.ToString & " event."
                IsEnabledWarnOnSubmit = True
            End If
            WarningVisibility = Visibility.Visible
        ElseIf EventData.DataItem IsNot Nothing AndAlso EventData.DataItem.ValueTypeId = MachineEvent.MdiValue.ValueTypeIdEnum.Session Then
            If Not ProposedSession Is Nothing Then
                Select Case newestHistoryItem.ValueRoleId
                    Case EMEvValueRoleId.SessionClose
                        Select Case ProposedSession.Role
                            Case MachineEvent.SessionValue.RoleEnum.Mark, MachineEvent.SessionValue.RoleEnum.Close
                                WarningVisibility = Visibility.Visible
                                WarningMsg = "You already Closed the previous session. Creating a " & ProposedSession.Role.ToString & " event will create an exception."
                                IsEnabledWarnOnSubmit = True
                        End Select
                    Case EMEvValueRoleId.SessionOpen, EMEvValueRoleId.SessionMark
                        If ProposedSession.Role = MachineEvent.SessionValue.RoleEnum.Open Then
                            WarningVisibility = Visibility.Visible
                            WarningMsg = "You have already Opened a session. Creating another Open event will create an exception."
                            IsEnabledWarnOnSubmit = True
                        End If
                End Select
            End If
        End If

        ' Always written, so an earlier warning is cleared when no case applies.
        SessionValueWarningTextBlock.Text = WarningMsg
        SessionValueWarningTextBlock.Visibility = WarningVisibility
    End Sub

    ''' <summary>
    ''' The text box itself is passed to StripDelimiters; only when it returns False is the text
    ''' stored under the current value's key and the submit button refreshed.
    ''' </summary>
    Private Sub ValueDataTextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Const Source As String = "ValueDataTextBox_TextChanged"

        My.Application.DbRulesWrapper.LogMessage(Source & ": begin", DbRulesWrapper.EMessageLevel.Debug)
        Try
            If Not EventData.StripDelimiters(ValueDataTextBox) Then
                CurrentValueData = ValueDataTextBox.Text
                UpdateSubmitButton()
            End If
        Catch ex As Exception
            My.Application.DbRulesWrapper.LogMessage(ex.ToString, DbRulesWrapper.EMessageLevel.Failure)
        Finally
            My.Application.DbRulesWrapper.LogMessage(Source & ": end", DbRulesWrapper.EMessageLevel.ReturnStatus)
        End Try
    End Sub

#Region "Misc."
    ''' <summary>
    ''' After a set, EventData.SessionValue is non-Nothing only for a session value and
    ''' EventData.StateValue only for a state value; any other value, or Nothing, leaves both
    ''' Nothing.
    ''' </summary>
    Private Property CurrentValue() As MachineEvent.ValueBase
        Get
            Return _currentValue
        End Get
        Set(ByVal value As MachineEvent.ValueBase)
            _currentValue = value
            ' The chosen value is what the command text and the profile read.
            EventData.SessionValue = TryCast(value, MachineEvent.SessionValue)
            EventData.StateValue = TryCast(value, MachineEvent.StateValue)
        End Set
    End Property

    ''' <summary>
    ''' Keyed by the given value: Nothing reads as an empty string and its writes are dropped. A
    ''' missing key makes the dictionary indexer throw, which is caught to read as an empty string.
    ''' The setter's Item assignment adds or replaces, so repeated writes never fail on a duplicate
    ''' key.
    ''' </summary>
    Private Property CurrentValueData(ByVal v As MachineEvent.ValueBase) As String
        Get
            If v Is Nothing Then
                Return ""
            Else
                Dim s As String = ""
                Try
                    s = _currentValueData(v.Key)
                Catch ex As Exception
                    s = ""
                End Try
                Return s
            End If
        End Get
        Set(ByVal value As String)
            If Not v Is Nothing Then
                _currentValueData.Item(v.Key) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shorthand for the indexed form with CurrentValue, so with no current value it reads an empty
    ''' string and ignores writes.
    ''' </summary>
    Private Property CurrentValueData() As String
        Get
            Return Me.CurrentValueData(CurrentValue)
        End Get
        Set(ByVal value As String)
            Me.CurrentValueData(CurrentValue) = value
        End Set
    End Property

    Private ReadOnly Property EventData() As MachineEvent.EventData
        Get
            Return _eventData
        End Get
    End Property

    Private Property ProblemDetails() As String
        Get
            Return _problemDetails
        End Get
        Set(ByVal value As String)
            _problemDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Only reveals the button; the message is shown when the button is clicked.
    ''' </summary>
    Public Sub NotifyConnectionFailure()
        ProblemDetails = "database connection failed"
        cmdErrorDetails.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Stores strMessage as the details text, prints it to the debug output and reveals the details
    ''' button.
    ''' </summary>
    Public Sub NotifyError(ByVal strMessage As String, ByVal strLogged As String)
        ProblemDetails = strMessage
        Debug.Print(strMessage)
        cmdErrorDetails.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Collapsing the button after showing the text means it reappears only on the next NotifyError
    ''' or NotifyConnectionFailure.
    ''' </summary>
    Private Sub ErrorDetailsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        MsgBox(ProblemDetails)
        cmdErrorDetails.Visibility = Windows.Visibility.Collapsed
    End Sub
#End Region

    ''' <summary>
    ''' Handle input from the value data text box
    ''' </summary>
    ''' <param name="sender">the text box</param>
    ''' <param name="e">not used</param>
    Private Sub ValueDataTextBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Typing only updates the in-memory dictionary; the profile save with the ValueData rule
        ' happens when the box loses focus.
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.ValueData)
    End Sub

#Region "Auto-size ValueDataTextBox.MinWidth"
    ''' <summary>
    ''' MinWidth rises to the largest ActualWidth seen, up to MaxWidth, so the box never shrinks
    ''' back. Example: MinWidth 50, ActualWidth 80, MaxWidth 200 sets MinWidth to 80; a later
    ''' ActualWidth of 60 leaves it at 80.
    ''' </summary>
    Private Sub ValueDataTextBox_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        If ValueDataTextBox.MinWidth < ValueDataTextBox.ActualWidth And ValueDataTextBox.ActualWidth <= ValueDataTextBox.MaxWidth Then
            ValueDataTextBox.MinWidth = ValueDataTextBox.ActualWidth
        End If
    End Sub

    ''' <summary>
    ''' Same rise-only rule for ResultText.
    ''' </summary>
    Private Sub ResultText_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        If ResultText.MinWidth < ResultText.ActualWidth And ResultText.ActualWidth <= ResultText.MaxWidth Then
            ResultText.MinWidth = ResultText.ActualWidth
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Clears the grid first, then, when both machine tool and data item are set, recovers a cached
    ''' layout or builds one. Built columns: Event for session and state items, Time always, the
    ''' identifier name and for DncFile identifiers Version, item data when present, and Value and
    ''' Data only when some listed value has data. Example: a state item needing an identifier, with
    ''' no item data and no value data, gets Event, Time and identifier columns. A failure shows a
    ''' message and may leave the view Nothing.
    ''' </summary>
    Private Sub SetupHistoryListView()
        Try
            HistoryListView.View = Nothing
            HistoryListView.Items.Clear()
        Catch ex As Exception
            MessageBox.Show("Cannot clean up history list view")
        End Try

        ' Or evaluates both tests; if either is Nothing the grid stays cleared with no view, and
        ' UpdateHistory then adds no rows.
        If EventData.MachineTool Is Nothing Or EventData.DataItem Is Nothing Then
        Else
            Try
                Dim hvdi As HistoryListViewData = Me.GetSelectedHistoryListViewData(EventData.MachineTool, EventData.DataItem)

                If hvdi Is Nothing Then
                    Dim IsDisplayEvent As Boolean = False
                    Dim view As New GridView
                    Dim column As GridViewColumn = Nothing

                    view.AllowsColumnReorder = False

                    Select Case EventData.DataItem.ValueTypeId
                        Case MachineEvent.MdiValue.ValueTypeIdEnum.Session, _
                                MachineEvent.MdiValue.ValueTypeIdEnum.State
                            IsDisplayEvent = True
                    End Select

                    If IsDisplayEvent Then
                        column = New GridViewColumn
                        column.Header = "Event"
                        ' A NaN width makes the column size itself to its content.
                        column.Width = Double.NaN
                        column.DisplayMemberBinding = New Binding("EventName")
                        view.Columns.Add(column)
                    End If

                    column = New GridViewColumn
                    column.Header = "Time"
                    column.Width = Double.NaN
                    column.DisplayMemberBinding = New Binding("EventTime")
                    view.Columns.Add(column)

                    If EventData.DataItem.RequiresIdentifier Then
                        column = New GridViewColumn
                        column.Header = EventData.DataItem.IdentifierName
                        column.Width = Double.NaN
                        column.DisplayMemberBinding = New Binding("IdentifierName")
                        view.Columns.Add(column)

                        Select Case EventData.DataItem.IdentifierObjectTypeId
                            Case MachineEvent.IdentifierObjectInterface.TypeIdEnum.DncFile
                                column = New GridViewColumn
                                column.Header = "Version"
                                column.DisplayMemberBinding = New Binding("IdentifierVersion")
                                view.Columns.Add(column)
                        End Select
                    End If

                    If EventData.DataItem.HasItemData Then
                        column = New GridViewColumn
                        column.Header = EventData.DataItem.ItemDataDescription
                        column.Width = Double.NaN
                        column.DisplayMemberBinding = New Binding("ItemData")
                        view.Columns.Add(column)
                    End If

                    If IsDisplayEvent Then
                        Dim ValueIsDefined As Boolean = False

                        ' The values are loaded here, since the create tab that also loads them is
                        ' rebuilt only after the history list is set up.
                        Select Case EventData.DataItem.ValueTypeId
                            Case MachineEvent.MdiValue.ValueTypeIdEnum.Session
                                EventData.DataItem.SessionList.Values.Refresh()
                                ' One value with data is enough to add the Value and Data columns,
                                ' so the loop stops at the first.
                                For Each v As MachineEvent.SessionValue In EventData.DataItem.SessionList.Values
                                    If v.HasData Then
                                        ValueIsDefined = True
                                        Exit For
                                    End If
                                Next
                            Case MachineEvent.MdiValue.ValueTypeIdEnum.State
                                EventData.DataItem.StateList.Values.Refresh()
                                For Each v As MachineEvent.StateValue In EventData.DataItem.StateList.Values
                                    If v.HasData Then
                                        ValueIsDefined = True
                                        Exit For
                                    End If
                                Next
                        End Select

                        If ValueIsDefined Then
                            column = New GridViewColumn
                            column.Header = "Value"
                            column.Width = Double.NaN
                            column.DisplayMemberBinding = New Binding("ValueDescription")
                            view.Columns.Add(column)

                            column = New GridViewColumn
                            column.Header = "Data"
                            column.Width = Double.NaN
                            column.DisplayMemberBinding = New Binding("ValueData")
                            view.Columns.Add(column)
                        End If
                    End If

                    ' A newly built layout is not cached here; StoreHistoryListView adds it to the
                    ' dictionary.
                    HistoryListView.View = view
                Else
                    hvdi.Recover(HistoryListView)
                End If
            Catch ex As Exception
                MessageBox.Show("Cannot set up history list view")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the filtered-sessions grid from the column definitions the factory gives for the
    ''' current data item, one column per definition, with each BindingSource used as the binding
    ''' path. Any exception only goes to the debug output and can leave the view Nothing.
    ''' </summary>
    Private Sub SetupFilteredSessionsListView()
        Dim sl As ListView = FilteredSessionsListView
        Try
            sl.View = Nothing
            ' Resetting MinWidth and setting NaN width and height let the list size to the new
            ' columns instead of keeping its earlier size.
            sl.MinWidth = 0.0#
            sl.Width = Double.NaN
            sl.Height = Double.NaN
            IsCalculatedFilteredSessionsMarginSize = False

            Dim view As New GridView
            view.AllowsColumnReorder = False
            Dim f As Sf703ToolsCommon.MEvSessionHistoryListViewData.ColumnDefinitionsFactory = Sf703ToolsCommon.MEvSessionHistoryListViewData.ColumnDefinitionsFactory.Create(EventData.DataItem)
            Dim definitions As Sf703ToolsCommon.MEvSessionHistoryListViewData.ColumnDefinitions = f.GetRecordColumnDefinitions(Sf703ToolsCommon.MEvSessionHistoryListViewData.ColumnDefinitions.TypeId.ListView)

            For Each definition As Sf703ToolsCommon.MEvSessionHistoryListViewData.ColumnDefinition In definitions.Items
                Dim column As New GridViewColumn
                column.Header = definition.Header
                column.Width = Double.NaN
                column.DisplayMemberBinding = New Binding(definition.BindingSource)
                view.Columns.Add(column)
            Next

            sl.View = view
        Catch ex As Exception
            Debug.Print("Cannot display session list view")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current grid into the cache entry for the current tool and item, creating and
    ''' adding the entry on first use. The key comes from EventData, so this must run before the
    ''' tool or item changes or the grid is stored under the new pair. The lookup first keeps
    ''' Dictionary.Add from getting a duplicate key, which would throw.
    ''' </summary>
    Private Sub StoreHistoryListView()
        If EventData.MachineTool Is Nothing Then
        ElseIf EventData.DataItem Is Nothing Then
        Else

            Dim hvdi As HistoryListViewData = GetSelectedHistoryListViewData(EventData.MachineTool, EventData.DataItem)
            If hvdi Is Nothing Then
                hvdi = HistoryListViewData.Create(EventData.MachineTool, EventData.DataItem)
                If Not hvdi Is Nothing Then
                    _HistoryListViewDataDictionary.Add(hvdi.Key, hvdi)
                End If
            End If

            If Not hvdi Is Nothing Then
                hvdi.Store(HistoryListView)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A missing key makes the dictionary indexer throw; the catch turns that into Nothing, which
    ''' callers read as no cached layout.
    ''' </summary>
    Private Function GetSelectedHistoryListViewData(ByVal mt As MachineTool, ByVal di As MachineEvent.DataItem) As HistoryListViewData
        Try
            Return _HistoryListViewDataDictionary(HistoryListViewData.Key(mt, di))
        Catch ex As Exception
            Debug.Print("Cannot find matching item")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Does nothing while the grid has no view. Inserting at 0 keeps the newest row first; at 10
    ''' rows an insert makes 11, and RemoveAt(10) drops the oldest to return to 10.
    ''' </summary>
    Private Sub UpdateHistory(ByVal eventTime As Date)
        If Not HistoryListView.View Is Nothing Then
            Dim p As HistoryItem = MakeHistoryItem(eventTime)
            If Not p Is Nothing Then
                HistoryListView.Items.Insert(0, p)
                If HistoryListView.Items.Count > conHistorySize Then
                    HistoryListView.Items.RemoveAt(conHistorySize)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' EventData.DataItem must be non-Nothing here; value types other than state and session do
    ''' nothing.
    ''' </summary>
    Private Sub UpdateItemDataValueData()
        Select Case EventData.DataItem.ValueTypeId
            Case MachineEvent.MdiValue.ValueTypeIdEnum.State
                UpdateItemDataValueDataState()
            Case MachineEvent.MdiValue.ValueTypeIdEnum.Session
                UpdateItemDataValueDataSession()
        End Select
    End Sub

    ''' <summary>
    ''' Acts only when the session tree is visible and its selected item is a TreeViewItem with a
    ''' SessionValue header. A Close selection clears the visible item-data inputs. It then scans
    ''' every leaf and selects a follow-up value: for Close the default Open; for Open the Mark with
    ''' the lowest SortPosition, else the default Close; for Mark the lowest Mark after the selected
    ''' one, else the default Close. Example: selected Mark at 2 and Marks at 1, 3 and 5 selects the
    ''' Mark at 3.
    ''' </summary>
    Private Sub UpdateItemDataValueDataSession()
        If Not SessionValueTreeView.IsVisible Then
        Else
            Dim selectedTVI As TreeViewItem = TryCast(SessionValueTreeView.SelectedItem, TreeViewItem)

            If selectedTVI Is Nothing Then
            Else
                Debug.Print(selectedTVI.ToString)
                Dim SelectedTreeViewItemSessionValue As MachineEvent.SessionValue = TryCast(selectedTVI.Header, MachineEvent.SessionValue)

                If SelectedTreeViewItemSessionValue Is Nothing Then
                Else
                    Debug.Print(SelectedTreeViewItemSessionValue.ToString)

                    Dim bIsProposedSessionRoleClose As Boolean = False
                    Dim bIsProposedSessionRoleMark As Boolean = False
                    Dim bIsProposedSessionRoleOpen As Boolean = False

                    Select Case SelectedTreeViewItemSessionValue.Role
                        Case MachineEvent.SessionValue.RoleEnum.Close
                            bIsProposedSessionRoleClose = True
                        Case MachineEvent.SessionValue.RoleEnum.Mark
                            bIsProposedSessionRoleMark = True
                        Case MachineEvent.SessionValue.RoleEnum.Open
                            bIsProposedSessionRoleOpen = True
                    End Select

                    If bIsProposedSessionRoleClose Then
                        With ItemDataTextBox
                            ' A control is focused before clearing it, and only when it is both
                            ' visible and focusable.
                            If .IsVisible And .Focusable Then
                                .Focus()
                                .Text = ""
                            End If
                        End With

                        With ItemDataPicklistComboBox
                            If .IsVisible And .Focusable Then
                                .Focus()
                                .Text = ""
                            End If
                        End With
                    End If

                    ' select default item based on selected session role
                    Dim defaultOpenTvi As TreeViewItem = Nothing
                    Dim defaultCloseTvi As TreeViewItem = Nothing
                    Dim nextMarkValue As MachineEvent.SessionValue = Nothing
                    Dim nextMarkTvi As TreeViewItem = Nothing

                    ' Depth-first scan with an explicit stack; only leaves are examined and
                    ' non-TreeViewItem entries are skipped. Popping visits items in reverse order,
                    ' so when several IsDefault values match, the last one visited is kept.
                    Dim stk As Stack(Of Object) = New Stack(Of Object)

                    For Each obj In SessionValueTreeView.Items
                        stk.Push(obj)
                    Next

                    While (stk.Count > 0)
                        Dim obj As Object = stk.Pop()
                        ' Reuses selectedTVI as the scan cursor; the original selection lives on
                        ' in SelectedTreeViewItemSessionValue.
                        selectedTVI = TryCast(obj, TreeViewItem)
                        If selectedTVI Is Nothing Then
                        Else

                            If selectedTVI.Items.Count > 0 Then
                                For Each obj In selectedTVI.Items
                                    stk.Push(obj)
                                Next
                            Else
                                Dim v As MachineEvent.SessionValue = TryCast(selectedTVI.Header, MachineEvent.SessionValue)

                                If Not v Is Nothing Then
                                    If bIsProposedSessionRoleClose Then
                                        If (v.Role = MachineEvent.SessionValue.RoleEnum.Open) And (v.IsDefault = True) Then
                                            defaultOpenTvi = selectedTVI
                                        End If
                                    ElseIf bIsProposedSessionRoleOpen Then
                                        Select Case v.Role
                                            Case MachineEvent.SessionValue.RoleEnum.Mark
                                                If nextMarkValue Is Nothing Then
                                                    nextMarkValue = v
                                                    nextMarkTvi = selectedTVI
                                                ElseIf (v.SortPosition < nextMarkValue.SortPosition) Then
                                                    nextMarkValue = v
                                                    nextMarkTvi = selectedTVI
                                                End If
                                            Case MachineEvent.SessionValue.RoleEnum.Close
                                                If (v.IsDefault = True) Then
                                                    defaultCloseTvi = selectedTVI
                                                End If
                                        End Select
                                    ElseIf bIsProposedSessionRoleMark Then
                                        Select Case v.Role
                                            Case MachineEvent.SessionValue.RoleEnum.Mark
                                                ' Only Marks strictly after the selected Mark
                                                ' qualify, so the selection and earlier Marks are
                                                ' skipped.
                                                If (SelectedTreeViewItemSessionValue.SortPosition < v.SortPosition) Then
                                                    If nextMarkValue Is Nothing Then
                                                        nextMarkValue = v
                                                        nextMarkTvi = selectedTVI
                                                    ElseIf (v.SortPosition < nextMarkValue.SortPosition) Then
                                                        nextMarkValue = v
                                                        nextMarkTvi = selectedTVI
                                                    End If
                                                End If
                                            Case MachineEvent.SessionValue.RoleEnum.Close
                                                If (v.IsDefault = True) Then
                                                    defaultCloseTvi = selectedTVI
                                                End If
                                        End Select
                                    End If
                                End If

                                ' Runs for every leaf, so each visible value-data control is
                                ' cleared and focus is returned to the leaf.
                                With ValueDataTextBox
                                    If .IsVisible And .Focusable Then
                                        .Focus()
                                        .Text = ""
                                        selectedTVI.Focus()
                                    End If

                                End With
                                With ValueDataPicklistComboBox
                                    If .IsVisible And .Focusable Then
                                        .Focus()
                                        .Text = ""
                                        selectedTVI.Focus()
                                    End If
                                End With
                            End If
                        End If
                    End While

                    Dim selectedDefaultTvi As TreeViewItem = Nothing

                    If bIsProposedSessionRoleClose Then
                        ' the close case: select the default open
                        selectedDefaultTvi = defaultOpenTvi
                    ElseIf bIsProposedSessionRoleOpen Or bIsProposedSessionRoleMark Then
                        ' open or mark: select the first following mark, otherwise the default close
                        If Not nextMarkTvi Is Nothing Then
                            selectedDefaultTvi = nextMarkTvi
                        ElseIf Not defaultCloseTvi Is Nothing Then
                            selectedDefaultTvi = defaultCloseTvi
                        End If
                    End If
                    If Not selectedDefaultTvi Is Nothing Then
                        ' Setting IsSelected raises the tree's SelectedItemChanged event for the
                        ' newly chosen item.
                        selectedDefaultTvi.IsSelected = True
                        selectedDefaultTvi.Focus()
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only when the value-data box is visible: clears it, focuses it briefly, then moves focus to
    ''' the submit button.
    ''' </summary>
    Private Sub UpdateItemDataValueDataState()
        With ValueDataTextBox
            If .Visibility = Windows.Visibility.Visible Then
                .Text = ""
                .Focus()
                SubmitButton.Focus()
            End If
        End With
    End Sub
End Class
