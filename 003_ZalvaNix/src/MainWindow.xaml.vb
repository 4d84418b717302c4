' Builds the main window's two tabs: one creates a machine event record as a text file for a
' chosen machine tool and data item, and one changes the start and end times of recorded sessions.
' Startup, the machine tool dialog and the data item chooser all end in
' UpdateAfterSelectionChanged. That method saves the choice to the profile and rebuilds both tabs.
' On the create tab, the data item's value type decides which identifier, item data, session or
' state value and value data controls appear. Each edit writes into the shared EventData and
' re-runs UpdateSubmitButton, whose validity check also sets the parsed value data used in the
' preview and the file. On the edit tab, ranges and counts come from the shared data records and
' are held as label and button content.
#Region " References_MainWindow "

#Region " Imports "

#Region " .NET "

Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls

#End Region

#Region " ZenvoRio Tools "

Imports Sf703ToolsCommon
Imports Sf703ToolsCommon.Utility

#End Region

#Region " Project References "

Imports ZalvaNix.MachineEvent

#End Region

#End Region

#End Region

Partial Public Class MainWindow
    Inherits Window

#Region " Constructor "

    ''' <summary>
    ''' The window's state exists before InitializeComponent, so handlers fired while the controls
    ''' are built find it.
    ''' </summary>
    Public Sub New()
        ' The lookup tables are created before InitializeComponent, because handlers that fire
        ' while the XAML controls are built can already read them.
        _selectedIdentifier = New Dictionary(Of String, Object)
        ' ReDim takes an upper bound, so the array gets one slot for each integer from 0 to the
        ' largest TypeIdEnum value. For example, if the largest value is 4, it has slots 0 to 4,
        ' and any enum value can index it directly.
        ReDim _selectedIdentifierByTypeId([Enum].GetValues(GetType(IdentifierObjectInterface.TypeIdEnum)).Cast(Of Integer).Max)
        _currentValueData = New Dictionary(Of String, String)
        _eventData = New MachineEvent.EventData
        _HistoryListViewDataDictionary = New Dictionary(Of String, HistoryListViewData)

        InitializeComponent()
        Me.DateTimeRuleComboBox.ItemsSource = DateTimeRules.Items
        ' The RuleId value is used as a list index, so this selects the Current rule only while
        ' DateTimeRules.Items lists the rules in RuleId order.
        Me.DateTimeRuleComboBox.SelectedIndex = DateTimeRule.RuleId.Current
    End Sub

    ''' <summary>
    ''' Restores the user's last machine tool, data item and entries from the profile.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Called without arguments, this fills EventData from the profile before the first layout.
        ' The Machine rule in the next call then saves that same state back and draws it.
        EventData.RecoverFromProfile()
        Me.UpdateAfterSelectionChanged(MachineEvent.EventData.SaveRuleEnum.Machine)
    End Sub

#End Region


#Region " Properties Private "

    ''' <summary>
    ''' Returns False when no value is chosen and True when the value carries no data. Otherwise the
    ''' entry is parsed by the value's data type, and only a successful parse replaces
    ''' EventData.ValueData. For example, "12" on an integer value stores 12 and returns True, while
    ''' "1.5" returns False and leaves ValueData as it was.
    ''' </summary>
    Private ReadOnly Property IsValidValueData(ByVal v As ValueBase) As Boolean
        Get

            ' Checks the data type.  For Picklist values, sets EventData.ValueData to the Picklist value.

            ' Basic data
            '
            Dim Data As String = Me.ValueDataTextBox.Text.Trim

            ' Picklist check
            '
            If v Is Nothing Then
                Return False
            End If
            If Not v.HasData Then
                Return True
            End If
            ' The picklist is looked up through the value's selection. Only when one is selected
            ' does the combo box replace the trimmed text box entry.
            Dim pl As Picklist = If(v.DataValuePicklistSelection Is Nothing, Nothing, v.DataValuePicklistSelection.SelectedPicklist)
            If pl IsNot Nothing Then
                Dim plv As PicklistValue = TryCast(Me.ValueDataPicklistComboBox.SelectedItem, PicklistValue)
                If plv Is Nothing Then
                    ' No PicklistValue is selected, so the text typed into the editable combo box
                    ' is used as it stands, without trimming.
                    Data = Me.ValueDataPicklistComboBox.Text
                Else
                    Data = plv.Value
                End If
            End If
            Select Case v.DataTypeId
                Case ValueBase.ValueDataTypeIdEnum.IntegerValue
                    Dim I As Integer = Nothing
                    If Integer.TryParse(Data, I) Then
                        EventData.ValueData = I
                        Return True
                    End If
                    Return False
                ' Double.TryParse follows the current culture, so the accepted decimal separator
                ' depends on the machine's settings.
                Case ValueBase.ValueDataTypeIdEnum.FloatValue
                    Dim D As Double = Nothing
                    If Double.TryParse(Data, D) Then
                        EventData.ValueData = D
                        Return True
                    End If
                    Return False
                Case Else
                    ' Any other data type is kept as a string, and an empty string makes the entry
                    ' invalid.
                    EventData.ValueData = Data
                    Return EventData.ValueData.ToString.Length > 0
            End Select

        End Get
    End Property

    ''' <summary>
    ''' A data item is needed, and for Session and State items a chosen value whose data is valid
    ''' (IsValidValueData, which writes EventData.ValueData).
    ''' </summary>
    Private ReadOnly Property IsValidForSubmit() As Boolean
        Get
            Dim di As MachineEvent.DataItem = EventData.DataItem
            If di Is Nothing Then Return False
            ' Generic data items carry no session or state value, so a data item alone is enough
            ' for them.
            If di.ValueTypeId = MdiValue.ValueTypeIdEnum.Generic Then Return True
            ' The session value is used when there is one, otherwise the state value. When both
            ' are Nothing, IsValidValueData returns False. The call also refreshes
            ' EventData.ValueData as a side effect.
            Return Me.IsValidValueData(If(CType(EventData.SessionValue, ValueBase), EventData.StateValue))
        End Get
    End Property

#End Region

#Region " Methods Private "

#Region " General "

    ''' <summary>
    ''' Hidden rather than Collapsed, so a hidden control keeps its space and the grid layout does
    ''' not shift.
    ''' </summary>
    Private Function BooleanToVisibility(ByVal blnValue As Boolean) As Windows.Visibility
        If blnValue Then
            Return Windows.Visibility.Visible
        End If
        Return Windows.Visibility.Hidden
    End Function

    Private Sub UpdateAfterMachineOrDataItemChanged()
        ' The create tab is rebuilt before the edit tab, and the MinWidth reset comes last so that
        ' the new content can set the sizes again.
        Me.UpdateCreateTab()
        Me.UpdateEditTab()
        ResetSizeRules()
    End Sub

    ''' <summary>
    ''' The common end of the start and of the machine tool and data item selections: the
    ''' selection is saved, the history list set up for it and both tabs rebuilt.
    ''' </summary>
    Private Sub UpdateAfterSelectionChanged(ByVal ruleId As MachineEvent.EventData.SaveRuleEnum)
        ' The selection is written to the profile before the history list and the tabs are rebuilt
        ' from EventData. The ruleId tells the profile which part of the selection changed.
        EventData.SaveToProfile(ruleId)
        Me.SetupHistoryListView()
        ' The button shows the machine tool object itself, or the prompt text while none is
        ' chosen.
        Me.SelectMachineToolButton.Content = If(CObj(EventData.MachineTool), My.Resources.SelectAMachine)
        ' A data item can be chosen only after a machine tool, so the data item button is enabled
        ' only when one is set.
        Me.SelectDataItemButton.IsEnabled = EventData.MachineTool IsNot Nothing
        Me.UpdateAfterMachineOrDataItemChanged()
        Me.UpdateSubmitButton()
    End Sub

    ''' <summary>
    ''' The history rows of the previous selection are stored before the machine tool's own last
    ''' data item and entries are restored.
    ''' </summary>
    Private Sub SelectMachineToolButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim w As New MachineToolSelectWindow(Me, EventData.MachineTool, GlobalData.MyData.MachineTools)
        w.ShowDialog()
        ' The history list is stored while EventData still holds the previous selection; the
        ' recovery on the next line replaces that selection.
        Me.StoreHistoryListView()
        ' The dialog's choice is read after ShowDialog returns and before Close.
        EventData.RecoverFromProfile(w.SelectedMachineTool)
        ' The dialog only hides itself, so it is closed here once its choice is read.
        w.Close()
        Me.UpdateAfterSelectionChanged(MachineEvent.EventData.SaveRuleEnum.Machine)
    End Sub

    Private Sub SelectDataItemButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The chooser starts from the current data item, and its result replaces it through
        ' RecoverFromProfile. The data item's own saved entries are restored for the same machine
        ' tool.
        Dim di As MachineEvent.DataItem = GlobalData.MyData.DataItems.Choose(Me, EventData.DataItem)
        Me.StoreHistoryListView()
        EventData.RecoverFromProfile(di)
        Me.UpdateAfterSelectionChanged(MachineEvent.EventData.SaveRuleEnum.DataItem)
    End Sub

    ''' <summary>
    ''' Value data and result boxes only ever grow their MinWidth; a new selection lets them shrink
    ''' to its content again.
    ''' </summary>
    Private Sub ResetSizeRules()
        ' MinWidth goes back to zero, so the value box and the result text can narrow to fit the
        ' new selection's content.
        Me.ValueDataTextBox.MinWidth = 0
        Me.ResultText.MinWidth = 0
    End Sub

#End Region

#Region " Tab: Create Records "

    ''' <summary>
    ''' Fills the create tab for the current data item. The identifier object, identifier text and
    ''' item data are read first and written back after the value-type setup, so that setup cannot
    ''' change them. The identifier is then shown in one of three controls: the read-only label for
    ''' object identifiers, the picklist combo when the data item has an identifier picklist, or the
    ''' text box otherwise.
    ''' </summary>
    Private Sub UpdateCreateTab()
        Dim di As MachineEvent.DataItem = EventData.DataItem
        Dim NeedIdentifierValue As Boolean
        Dim UseIdentifierTextBox As Boolean
        Dim idObj As MachineEvent.IdentifierObjectInterface
        Dim idTxt As String
        Dim ItemData As Object

        ' With no data item, the labels are blanked and every data entry control is hidden.
        ' Nothing else on the tab applies.
        If di Is Nothing Then
            Me.lblDataItem.Content = My.Resources.SelectADataItem
            Me.lblItemType.Content = ""
            Me.lblUtilizationRole.Content = ""
            Me.UpdateDataEntryItemsResetVisibility()
            Exit Sub
        End If

        idObj = EventData.IdentifierObject
        idTxt = EventData.IdentifierText
        ItemData = EventData.ItemData

        ' di is known to be non-null past the check above, so this reduces to RequiresIdentifier.
        NeedIdentifierValue = (di IsNot Nothing AndAlso di.RequiresIdentifier)
        UseIdentifierTextBox = False
        If NeedIdentifierValue Then
            ' NumericString and StringType identifiers are typed into the text box or the picklist
            ' combo. The object types (User, DncFile) are shown in the read-only label, which the
            ' select-identifier button fills.
            Select Case di.IdentifierObjectTypeId
                Case IdentifierObjectInterface.TypeIdEnum.NumericString, IdentifierObjectInterface.TypeIdEnum.StringType
                    UseIdentifierTextBox = True
            End Select
        End If

        Me.lblDataItem.Content = di
        ' The item type label shows the enum member's name, such as Session or State.
        Me.lblItemType.Content = [Enum].GetName(GetType(MdiValue.ValueTypeIdEnum), di.ValueTypeId)
        Me.lblUtilizationRole.Content = di.UtilizationRoleDescription

        ' Each value type first hides every entry control and then shows its own. Unknown types
        ' stay fully hidden.
        Select Case di.ValueTypeId
            Case MdiValue.ValueTypeIdEnum.Generic
                Me.UpdateDataEntryItemsGeneric(di)
            Case MdiValue.ValueTypeIdEnum.Session
                Me.UpdateDataEntryItemsSession(di)
            Case MdiValue.ValueTypeIdEnum.State
                Me.UpdateDataEntryItemsState(di)
            Case Else
                Me.UpdateDataEntryItemsResetVisibility()
        End Select

        ' The three values read at the start are restored here, whatever the per-type setup did to
        ' EventData.
        EventData.IdentifierObject = idObj
        EventData.IdentifierText = idTxt
        EventData.ItemData = ItemData

        If NeedIdentifierValue Then

            If Not UseIdentifierTextBox Then

                ' The setter records the identifier both under the data item's key and under its
                ' identifier type. The label then reads it back through the getter.
                Me.SelectedIdentifier(di) = EventData.IdentifierObject
                Me.IdentifierValueLabel.Content = Me.SelectedIdentifier(di)
                Me.IdentifierValueLabel.Visibility = Windows.Visibility.Visible
                Me.IdentifierPicklistComboBox.Visibility = Windows.Visibility.Hidden
                Me.IdentifierValueText.Visibility = Windows.Visibility.Hidden

            Else

                ' For text-type identifiers, a stored object takes precedence and is shown in the
                ' label. Without one, the typed text goes to the text box or the picklist combo.
                If idObj Is Nothing Then

                    Dim pls As MachineEvent.PicklistSelection = EventData.DataItem.PicklistSelectionIdentifier
                    If pls Is Nothing OrElse pls.SelectedPicklist Is Nothing Then

                        ' With no identifier picklist, the saved text is recorded and placed in
                        ' the text box, which is the only identifier control shown.
                        Me.SelectedIdentifier(di) = EventData.IdentifierText
                        Me.IdentifierValueText.Text = Me.SelectedIdentifier(di)
                        Me.IdentifierValueText.Visibility = Me.BooleanToVisibility(True)
                        Me.IdentifierPicklistComboBox.Visibility = Me.BooleanToVisibility(False)
                        Me.IdentifierValueLabel.Visibility = Me.BooleanToVisibility(False)


                    Else
                        Me.IdentifierValueText.Visibility = Me.BooleanToVisibility(False)
                        Me.IdentifierPicklistComboBox.Visibility = Me.BooleanToVisibility(True)
                        Me.IdentifierValueLabel.Visibility = Me.BooleanToVisibility(False)

                        ' The combo box is refilled from the picklist first. Its Text is then set
                        ' to the saved text, so an entry that is not in the list still shows.
                        Me.FillPicklistComboBox(pls.SelectedPicklist, Me.IdentifierPicklistComboBox)
                        Me.IdentifierPicklistComboBox.Text = idTxt

                    End If


                Else

                    ' A text-type identifier that already holds an object is shown in the
                    ' read-only label instead of the text box.
                    Me.SelectedIdentifier(di) = EventData.IdentifierObject
                    Me.IdentifierValueLabel.Content = Me.SelectedIdentifier(di)
                    Me.IdentifierValueLabel.Visibility = Me.BooleanToVisibility(True)
                    Me.IdentifierPicklistComboBox.Visibility = Me.BooleanToVisibility(False)

                End If

            End If

        Else

            ' A data item without an identifier shows none of the three identifier controls.
            Me.IdentifierValueText.Visibility = Me.BooleanToVisibility(False)
            Me.IdentifierPicklistComboBox.Visibility = Me.BooleanToVisibility(False)
            Me.IdentifierValueLabel.Visibility = Me.BooleanToVisibility(False)

        End If

        ' Item data uses the same choice as the identifier: a picklist combo box when one is
        ' selected, otherwise the text box.
        If di.HasItemData Then

            Dim pls As MachineEvent.PicklistSelection = EventData.DataItem.PicklistSelectionItemData
            If pls Is Nothing OrElse pls.SelectedPicklist Is Nothing Then

                Me.ItemDataPicklistComboBox.Visibility = Me.BooleanToVisibility(False)
                Me.ItemDataTextBox.Visibility = Me.BooleanToVisibility(True)
                If EventData.ItemData IsNot Nothing Then
                    ' When no item data is stored, the text box is emptied rather than keeping the
                    ' previous data item's entry.
                    Me.SelectedItemData = EventData.ItemData.ToString
                Else
                    Me.SelectedItemData = ""
                End If

            Else

                Me.ItemDataTextBox.Visibility = Me.BooleanToVisibility(False)
                Me.ItemDataPicklistComboBox.Visibility = Me.BooleanToVisibility(True)
                Me.FillPicklistComboBox(pls.SelectedPicklist, Me.ItemDataPicklistComboBox)
                ' The snapshot taken at the start is used here, so the combo box shows the item
                ' data from before the per-type setup.
                Me.ItemDataPicklistComboBox.Text = If(ItemData Is Nothing, "", ItemData.ToString)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Typed or picked identifier text (IdentifierValueText, IdentifierPicklistComboBox).
    ''' </summary>
    Private Sub Identifier_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' One handler serves both identifier controls, and the sender decides which control's text
        ' is taken.
        EventData.IdentifierText = If(sender Is Me.IdentifierPicklistComboBox, Me.IdentifierPicklistComboBox.Text, Me.IdentifierValueText.Text)
        ' The typed text is also stored per data item and per identifier type, so returning to
        ' this data item, or to another one with the same identifier type, shows it again.
        Me.SelectedIdentifier(EventData.DataItem) = EventData.IdentifierText
        Me.UpdateSubmitButton()
    End Sub

    Private Sub Identifier_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The profile is written when focus leaves the control, not on every keystroke.
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.Identifier)
    End Sub

    ''' <summary>
    ''' The identifier object (user, DNC file) is chosen through the data item's handler.
    ''' </summary>
    Private Sub SelectIdentifierButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim di As MachineEvent.DataItem = EventData.DataItem
        ' The handler's chooser starts from the current object, and its return value replaces the
        ' object. The profile is then saved at once, because there is no text control whose focus
        ' loss would trigger it.
        EventData.IdentifierObject = di.IdentifierHandler.Choose(Me, EventData.IdentifierObject)
        Me.SelectedIdentifier(di) = EventData.IdentifierObject
        Me.IdentifierValueLabel.Content = Me.SelectedIdentifier(di)
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.Identifier)
        Me.UpdateSubmitButton()
    End Sub

    ''' <summary>
    ''' Typed or picked item data (ItemDataTextBox, ItemDataPicklistComboBox).
    ''' </summary>
    Private Sub ItemData_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' For the text box, the value comes through SelectedItemData, which reads
        ' ItemDataTextBox.Text.
        EventData.ItemData = If(sender Is Me.ItemDataPicklistComboBox, Me.ItemDataPicklistComboBox.Text, Me.SelectedItemData)
        Me.UpdateSubmitButton()
    End Sub

    Private Sub ItemData_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        EventData.SaveToProfile(MachineEvent.EventData.SaveRuleEnum.ItemData)
    End Sub

    Private Sub ValueDataPicklistComboBox_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The picked value is not stored here. UpdateSubmitButton runs IsValidValueData, and that
        ' writes EventData.ValueData.
        Me.UpdateSubmitButton()
    End Sub

    ''' <summary>
    ''' Shows the command text a submit would write, and enables Submit only when there is one and
    ''' the entries are valid.
    ''' </summary>
    Private Sub UpdateSubmitButton()
        ' The validity check must run before the preview, because it writes the parsed ValueData
        ' that the preview text includes.
        Dim isValid As Boolean = Me.IsValidForSubmit
        Me.ResultText.Text = EventData.ToString(MachineEvent.EventData.ToStringFormatEnum.Preview, DateTime.Now)
        ' An empty preview keeps Submit disabled even when the entries pass the check.
        Me.SubmitButton.IsEnabled = isValid AndAlso Me.ResultText.Text.Length > 0
    End Sub

    ''' <summary>
    ''' Writes the command text into a new file of the MdiData folder, named by the submit time and
    ''' its sequence number, then records the history row and proposes the next value. The event
    ''' carries the submit time, or under Specified Time a picked time no later than it.
    ''' </summary>
    Private Sub SubmitButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The check is repeated here, which also refreshes EventData.ValueData right before it is
        ' written.
        If Not Me.IsValidForSubmit Then Exit Sub
        ' When the warning is enabled, its text is shown in an OK/Cancel box, and anything but OK
        ' leaves before a file is written.
        If Me.IsEnabledWarnOnSubmit AndAlso MsgBox(Me.SessionValueWarningTextBlock.Text, MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation) <> MsgBoxResult.Ok Then Exit Sub

        ' One timestamp serves as both the file name time and the default event time.
        Dim outputTime As DateTime = DateTime.Now
        Dim eventTime As DateTime = outputTime
        If CType(Me.DateTimeRuleComboBox.SelectedItem, DateTimeRule).Id = DateTimeRule.RuleId.Specified Then
            ' Under the Specified rule, the picker opens at the submit time and its upper bound is
            ' that time, so the event cannot be dated after its own file.
            eventTime = PickDateTimeHandler.HandleEditDateTimeClick(PickDateTimeHandler.MakeRules(Me.DateTimeRuleComboBox, DateTime.MinValue, outputTime, outputTime))
        End If
        ' The name is the submit time as year, month and day, then hours, minutes and seconds,
        ' then milliseconds, then the sequence number for that time, each part joined by an
        ' underscore and ending in ".txt".
        Dim fileName As String = String.Format("{0:yyyyMMdd_HHmmss_fff}_{1}.txt", outputTime, GlobalData.MyData.NextSequenceNumber(outputTime))
        ' The final False means an existing file of the same name is overwritten, not appended to.
        My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.CombinePath(GlobalData.MyData.MdiDataFolderName, fileName),
                                            EventData.ToString(MachineEvent.EventData.ToStringFormatEnum.Submit, eventTime), False)
        ' The history row takes the event time, which can differ from the time in the file name
        ' under the Specified rule.
        Me.UpdateHistory(eventTime)
        Me.UpdateItemDataValueData()
    End Sub

    ''' <summary>
    ''' The history row of the event just submitted, taken from EventData.
    ''' </summary>
    Private Function MakeHistoryItem(ByVal eventTime As Date) As HistoryItem
        ' As in IsValidForSubmit, the session value takes precedence over the state value.
        Dim v As ValueBase = If(CType(EventData.SessionValue, ValueBase), EventData.StateValue)
        Dim hasData As Boolean = v IsNot Nothing AndAlso v.HasData
        Dim dnc As DncFile = TryCast(EventData.IdentifierObject, DncFile)
        Dim roleId As MEvConstants.EMEvValueRoleId = MEvConstants.EMEvValueRoleId.Unknown
        If EventData.SessionValue IsNot Nothing Then
            ' The array is indexed by the session role's integer value, so roles 0, 1 and 2 map to
            ' Open, Mark and Close. Any other role value would fall outside the array. State
            ' values keep the Unknown role.
            roleId = {MEvConstants.EMEvValueRoleId.SessionOpen, MEvConstants.EMEvValueRoleId.SessionMark, MEvConstants.EMEvValueRoleId.SessionClose}(EventData.SessionValue.Role)
        End If
        ' The identifier column uses the object's Name form when there is an object, otherwise the
        ' typed text. The version column is filled only for DNC files, and the description and
        ' value data only when the value carries data.
        Return New HistoryItem(If(v Is Nothing, "", v.ToString),
                               eventTime,
                               If(EventData.IdentifierObject Is Nothing, EventData.IdentifierText, EventData.IdentifierObject.ToString(IdentifierObjectInterface.ModeIdEnum.Name)),
                               If(dnc Is Nothing, "", dnc.Version),
                               If(EventData.ItemData Is Nothing, "", EventData.ItemData.ToString),
                               If(hasData, v.DataDescription, ""),
                               If(hasData AndAlso EventData.ValueData IsNot Nothing, EventData.ValueData.ToString, ""),
                               roleId)
    End Function

#End Region

#Region " Tab: Edit Existing Records "

#Region " Update Tab "

    ''' <summary>
    ''' Editing applies only to Session data items on a chosen machine tool. Any other combination
    ''' disables the edit controls and zeroes the counts.
    ''' </summary>
    Private ReadOnly Property IsValidForEdit() As Boolean
        Get
            Dim di As MachineEvent.DataItem = EventData.DataItem
            Dim mt As MachineTool = EventData.MachineTool
            If di Is Nothing Then Return False
            If di.ValueTypeId <> MachineEvent.MdiValue.ValueTypeIdEnum.Session Then Return False
            If mt Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the edit tab from the shared data records. The list view is emptied, ranges and
    ''' totals are read, and the setters copy the full range and totals into the filter.
    ''' UpdateSessionCount then recomputes the filtered counts for that range.
    ''' </summary>
    Private Sub UpdateEditTab()
        Dim di As MachineEvent.DataItem = EventData.DataItem
        Dim mt As MachineTool = EventData.MachineTool

        ' Debug.Print is compiled only into debug builds, so these size traces do not run in
        ' release builds.
        Debug.Print("--- Update Edit Tab")
        Debug.Print("Before Clear: Filter List View: Width = " & FilteredSessionsListView.Width & ", Height = " & FilteredSessionsListView.Height)
        Debug.Print("Before Clear: Filter List View: MinWidth = " & FilteredSessionsListView.MinWidth & ", MinHeight = " & FilteredSessionsListView.MinHeight)
        Debug.Print("Before Clear: Filter List View: ActualWidth = " & FilteredSessionsListView.ActualWidth & ", ActualHeight = " & FilteredSessionsListView.ActualHeight)

        ' Resets Size Rules ... attempts tp fix problem with large "Filtered Sessions" ListView
        '
        FilteredSessionsListView.ItemsSource = Nothing
        ' The list source is cleared and the list is set up again before any counts are taken, so
        ' rows of the previous selection never remain on screen.
        SetupFilteredSessionsListView()

        Debug.Print("Before Clear: Filter List View: Width = " & FilteredSessionsListView.Width & ", Height = " & FilteredSessionsListView.Height)
        Debug.Print("Before Clear: Filter List View: MinWidth = " & FilteredSessionsListView.MinWidth & ", MinHeight = " & FilteredSessionsListView.MinHeight)
        Debug.Print("Before Clear: Filter List View: ActualWidth = " & FilteredSessionsListView.ActualWidth & ", ActualHeight = " & FilteredSessionsListView.ActualHeight)

        Dim canEdit As Boolean = Me.IsValidForEdit
        ' defaultRange counts unedited sessions only and supplies the date span and total.
        ' editedRange counts edited sessions only and supplies just their count.
        Dim defaultRange As Sf703ToolsCommon.MEvDateRange = Nothing
        Dim editedRange As Sf703ToolsCommon.MEvDateRange = Nothing

        ' Both range queries run only when editing is possible. Otherwise the ranges stay Nothing
        ' and the fallbacks below apply.
        If canEdit Then
            defaultRange = Sf703ToolsCommon.Utility.MyData.MachineEventHandler.DataRecords.GetDateRange(
                di,
                mt,
                Sf703ToolsCommon.MEvDataRecords.EEditedFilter.DefaultOnly
            )
            editedRange = Sf703ToolsCommon.Utility.MyData.MachineEventHandler.DataRecords.GetDateRange(
                di,
                mt,
                Sf703ToolsCommon.MEvDataRecords.EEditedFilter.EditedOnly
            )
        End If

        If defaultRange IsNot Nothing Then
            ' Setting the first and last dates also moves the filter start and end to them, so
            ' every rebuild resets the filter to the whole recorded range.
            Me.FirstDateAndTime = defaultRange.BeginDate
            Me.LastDateAndTime = defaultRange.EndDate
            Me.TotalSessions = defaultRange.SessionCount
        Else
            ' Without recorded sessions, both ends fall back to the current time and the totals to
            ' zero.
            Me.FirstDateAndTime = DateTime.Now
            Me.LastDateAndTime = DateTime.Now
            Me.TotalSessions = 0
        End If

        If editedRange IsNot Nothing Then
            Me.EditedTotalSessions = editedRange.SessionCount
        Else
            Me.EditedTotalSessions = 0
        End If

        Me.SelectFilterEndButton.IsEnabled = canEdit
        Me.SelectFilterStartButton.IsEnabled = canEdit
        Me.ApplyFilterDateTimeButton.IsEnabled = canEdit

        ' The session count is updated after the totals because the TotalSessions setters already
        ' put unfiltered values into the filtered labels. UpdateSessionCount replaces them with
        ' the queried counts.
        UpdateEditSelectedSessionButton()
        UpdateSessionCount()

    End Sub

    Private Sub UpdateSessionCount()
        Dim di As MachineEvent.DataItem = EventData.DataItem
        Dim mt As MachineTool = EventData.MachineTool
        ' Unedited and edited sessions are counted in two separate queries over the same filter
        ' window, matching the two total labels.
        If Me.IsValidForEdit Then
            Me.SessionsInFilteredTime = Sf703ToolsCommon.Utility.MyData.MachineEventHandler.DataRecords.GetSessionCountForTimeSpan(
                di,
                mt,
                Me.SelectedFilterStartDate,
                Me.SelectedFilterEndDate,
                Sf703ToolsCommon.MEvDataRecords.EEditedFilter.DefaultOnly
            )
            Me.EditedSessionsInFilteredTime = Sf703ToolsCommon.Utility.MyData.MachineEventHandler.DataRecords.GetSessionCountForTimeSpan(
                di,
                mt,
                Me.SelectedFilterStartDate,
                Me.SelectedFilterEndDate,
                Sf703ToolsCommon.MEvDataRecords.EEditedFilter.EditedOnly
            )
        Else
            Me.SessionsInFilteredTime = 0
            Me.EditedSessionsInFilteredTime = 0
        End If
    End Sub

    ''' <summary>
    ''' The filter start and end are picked within the recorded range; each button's tooltip names
    ''' the value in the picker.
    ''' </summary>
    Private Sub SelectFilterButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If sender Is Me.SelectFilterStartButton Then
            ' The picker is bounded by the recorded first and last dates and opens at the current
            ' filter value. The counts and list update only when Apply is pressed.
            Me.SelectedFilterStartDate = PickDateTimeHandler.HandleEditDateTimeClick(PickDateTimeHandler.MakeRules(sender, Me.FirstDateAndTime, Me.LastDateAndTime, Me.SelectedFilterStartDate))
        Else
            Me.SelectedFilterEndDate = PickDateTimeHandler.HandleEditDateTimeClick(PickDateTimeHandler.MakeRules(sender, Me.FirstDateAndTime, Me.LastDateAndTime, Me.SelectedFilterEndDate))
        End If
    End Sub

    Private Sub ApplyFilterDateTimeButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.UpdateSessionCount()
        ' The counts use the DefaultOnly and EditedOnly filters, but the list uses CurrentAll, so
        ' it shows the current version of every session in the window.
        Me.FilteredSessionsListView.ItemsSource = MEvSessionHistoryListViewData.GetSessionItems(EventData.DataItem, EventData.MachineTool, Me.SelectedFilterStartDate, Me.SelectedFilterEndDate, MEvDataRecords.EEditedFilter.CurrentAll)
        Me.UpdateEditSelectedSessionButton()
    End Sub

    Private Sub FilteredSessionsListView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Me.UpdateEditSelectedSessionButton()
    End Sub

    ''' <summary>
    ''' A session is edited through its close record.
    ''' </summary>
    Private Sub UpdateEditSelectedSessionButton()
        ' TryCast yields Nothing when no row is selected, which disables the button.
        Dim item As MEvSessionHistoryItem = TryCast(Me.FilteredSessionsListView.SelectedItem, MEvSessionHistoryItem)
        ' Only rows whose record has the SessionClose role enable editing.
        Me.EditSelectedSessionButton.IsEnabled = Me.IsValidForEdit AndAlso item IsNot Nothing AndAlso
            item.DataRecord.Value.RoleId = MEvConstants.EMEvValueRoleId.SessionClose
    End Sub

    ''' <summary>
    ''' The selected session gets a new start and end, picked within the recorded range. SaveChanges
    ''' saves the close record as a new version, and its open record too when the start moved.
    ''' </summary>
    Private Sub EditSelectedSessionButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The button is enabled only for a selected close record, so item is expected to be
        ' non-null here.
        Dim item As MEvSessionHistoryItem = TryCast(Me.FilteredSessionsListView.SelectedItem, MEvSessionHistoryItem)
        Dim dr As MEvDataRecord = item.DataRecord
        ' The new start is picked within the recorded range, beginning at the session's current
        ' start.
        Dim startTime As DateTime = PickDateTimeHandler.HandleEditDateTimeClick(PickDateTimeHandler.MakeRules(sender, Me.FirstDateAndTime, Me.LastDateAndTime, dr.ElapsedTime.StartTime))
        ' The end picker's lower bound is the start just chosen, so the end cannot be set before
        ' the start.
        Dim endTime As DateTime = PickDateTimeHandler.HandleEditDateTimeClick(PickDateTimeHandler.MakeRules(sender, startTime, Me.LastDateAndTime, dr.DateTimeStamp))
        ' Only timestamps that actually changed are registered as pending changes, so an unchanged
        ' start leaves the open record alone.
        If startTime <> dr.ElapsedTime.StartTime Then item.GetUpdatedValues.SetNewTimestamp(PendingChange.EChangeId.StartTime, startTime)
        If endTime <> dr.DateTimeStamp Then item.GetUpdatedValues.SetNewTimestamp(PendingChange.EChangeId.EndTime, endTime)

        Dim newEndRecord As MEvDataRecord = Nothing
        Dim newStartRecord As MEvDataRecord = Nothing
        ' SaveChanges reports success as a Boolean, and the new records come back through the last
        ' two arguments. On success the whole tab is rebuilt, which clears the list and resets the
        ' filter to the full range.
        If Sf703ToolsCommon.Utility.MyData.MachineEventHandler.DataRecords.SaveChanges(MEvDataRecords.EChangeType.EndRecord, item,
                MEvDataRecords.EditingUserAndDate.Create(GlobalData.MyData.ActiveUser, DateTime.Now), newEndRecord, newStartRecord) Then
            Me.UpdateEditTab()
        End If
    End Sub

    ''' <summary>
    ''' Like the first and last dates, the filter dates are held as the buttons' content.
    ''' </summary>
    Private Property SelectedFilterStartDate As DateTime
        Get
            ' Until a DateTime has been stored as the button's content, the filter start falls
            ' back to the first recorded date.
            If TypeOf Me.SelectFilterStartButton.Content Is DateTime Then Return CDate(Me.SelectFilterStartButton.Content)
            Return Me.FirstDateAndTime
        End Get
        Set(ByVal value As DateTime)
            Me.SelectFilterStartButton.Content = value
        End Set
    End Property

    Private Property SelectedFilterEndDate As DateTime
        Get
            If TypeOf Me.SelectFilterEndButton.Content Is DateTime Then Return CDate(Me.SelectFilterEndButton.Content)
            Return Me.LastDateAndTime
        End Get
        Set(ByVal value As DateTime)
            Me.SelectFilterEndButton.Content = value
        End Set
    End Property

    ''' <summary>
    ''' The label's content holds the value. Any content that is not a DateTime reads as the current
    ''' time.
    ''' </summary>
    Private Property FirstDateAndTime As DateTime
        Get
            If Me.FirstDateAndTimeValueLabel.Content IsNot Nothing AndAlso
                    TypeOf Me.FirstDateAndTimeValueLabel.Content Is DateTime Then
                Return CDate(Me.FirstDateAndTimeValueLabel.Content)
            End If
            Return DateTime.Now
        End Get
        Set(ByVal value As DateTime)
            Me.FirstDateAndTimeValueLabel.Content = value
            ' Setting the first date also moves the filter start to it.
            Me.SelectedFilterStartDate = value
        End Set
    End Property

    Private Property LastDateAndTime As DateTime
        Get
            If Me.LastDateAndTimeValueLabel.Content IsNot Nothing AndAlso
                    TypeOf Me.LastDateAndTimeValueLabel.Content Is DateTime Then
                Return CDate(Me.LastDateAndTimeValueLabel.Content)
            End If
            Return DateTime.Now
        End Get
        Set(ByVal value As DateTime)
            Me.LastDateAndTimeValueLabel.Content = value
            ' Setting the last date also moves the filter end to it.
            Me.SelectedFilterEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Integer counts are stored as label content. A missing or non-integer content reads as 0.
    ''' </summary>
    Private Property TotalSessions As Integer
        Get
            If Me.TotalSessionsValueLabel.Content IsNot Nothing Then
                If TypeOf Me.TotalSessionsValueLabel.Content Is Integer Then
                    Return CInt(Me.TotalSessionsValueLabel.Content)
                End If
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            Me.TotalSessionsValueLabel.Content = value
            ' Setting the total also sets the filtered count, until UpdateSessionCount queries the
            ' real one.
            Me.SessionsInFilteredTime = value
        End Set
    End Property

    Private Property EditedTotalSessions As Integer
        Get
            If Me.EditedTotalSessionsValueLabel.Content IsNot Nothing Then
                If TypeOf Me.EditedTotalSessionsValueLabel.Content Is Integer Then
                    Return CInt(Me.EditedTotalSessionsValueLabel.Content)
                End If
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            Me.EditedTotalSessionsValueLabel.Content = value
            ' As with TotalSessions, the edited total is copied into the edited filtered count.
            Me.EditedSessionsInFilteredTime = value
        End Set
    End Property

    Private Property SessionsInFilteredTime As Integer
        Get
            If Me.SessionsInFilteredTimeValueLabel.Content IsNot Nothing Then
                If TypeOf Me.SessionsInFilteredTimeValueLabel.Content Is Integer Then
                    Return CInt(Me.SessionsInFilteredTimeValueLabel.Content)
                End If
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            Me.SessionsInFilteredTimeValueLabel.Content = value
        End Set
    End Property

    Private Property EditedSessionsInFilteredTime As Integer
        Get
            If Me.EditedSessionsInFilteredTimeValueLabel.Content IsNot Nothing Then
                If TypeOf Me.EditedSessionsInFilteredTimeValueLabel.Content Is Integer Then
                    Return CInt(Me.EditedSessionsInFilteredTimeValueLabel.Content)
                End If
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            Me.EditedSessionsInFilteredTimeValueLabel.Content = value
        End Set
    End Property


#End Region

#Region " Update Data Entry controls "

    ''' <summary>
    ''' Does nothing when either argument is Nothing. Otherwise the picklist is refreshed before its
    ''' values are copied in, so the combo box reflects its current contents.
    ''' </summary>
    Private Sub FillPicklistComboBox(ByVal pl As MachineEvent.Picklist, ByVal cbo As Controls.ComboBox)
        If pl Is Nothing Then
            Exit Sub
        End If
        If cbo Is Nothing Then
            Exit Sub
        End If
        cbo.Items.Clear()
        pl.Refresh()
        For Each v As MachineEvent.PicklistValue In pl
            cbo.Items.Add(v)
        Next
    End Sub

    ''' <summary>
    ''' The identifier text box, identifier value label and both tree views are Collapsed and give
    ''' up their space. The other controls are Hidden and keep their place in the layout.
    ''' </summary>
    Private Sub UpdateDataEntryItemsResetVisibility()
        Me.IdentifierLabel.Visibility = System.Windows.Visibility.Hidden
        Me.IdentifierValueText.Visibility = System.Windows.Visibility.Collapsed
        Me.IdentifierValueLabel.Visibility = System.Windows.Visibility.Collapsed
        Me.IdentifierPicklistComboBox.Visibility = System.Windows.Visibility.Hidden
        Me.SelectIdentifierButton.Visibility = System.Windows.Visibility.Hidden

        Me.ItemDataLabel.Visibility = System.Windows.Visibility.Hidden
        Me.ItemDataTextBox.Visibility = System.Windows.Visibility.Hidden
        Me.ItemDataFormatLabel.Visibility = System.Windows.Visibility.Hidden
        Me.ItemDataPicklistComboBox.Visibility = System.Windows.Visibility.Hidden

        Me.SessionValueLabel.Visibility = System.Windows.Visibility.Hidden
        Me.SessionValueTreeView.Visibility = System.Windows.Visibility.Collapsed
        Me.StateValueLabel.Visibility = System.Windows.Visibility.Hidden
        Me.StateValueTreeView.Visibility = System.Windows.Visibility.Collapsed

        Me.ValueDataLabel.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataTextBox.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataFormatLabel.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataPicklistComboBox.Visibility = System.Windows.Visibility.Hidden
    End Sub

    Private Sub UpdateDataEntryItemsGeneric(ByVal [di] As MachineEvent.DataItem)
        Me.UpdateDataEntryItemsResetVisibility()
        Me.UpdateDataEntryItemsIdentifier(di)
    End Sub

    Private Sub UpdateDataEntryItemsSession(ByVal [di] As MachineEvent.DataItem)
        Me.UpdateDataEntryItemsResetVisibility()
        Me.UpdateDataEntryItemsIdentifier(di)
        Me.UpdateDataEntryItemsSessionValues(di)
    End Sub

    Private Sub UpdateDataEntryItemsState(ByVal [di] As MachineEvent.DataItem)
        Me.UpdateDataEntryItemsResetVisibility()
        Me.UpdateDataEntryItemsIdentifier(di)
        Me.UpdateDataEntryItemsStateValues(di)
    End Sub

    Private Sub UpdateDataEntryItemsIdentifier(ByVal [di] As MachineEvent.DataItem)
        ' vis means an identifier is required. hnd means that identifier is chosen through a
        ' handler. itm means the data item carries item data.
        Dim vis As Boolean = (di IsNot Nothing AndAlso [di].RequiresIdentifier)
        Dim hnd As Boolean = (vis AndAlso [di].IdentifierHandler IsNot Nothing)
        Dim itm As Boolean = (di IsNot Nothing AndAlso [di].HasItemData)

        Me.IdentifierLabel.Visibility = Me.BooleanToVisibility(vis)
        ' A required identifier without a handler is typed, so the text box shows only in that
        ' case. The label and select button show only when there is a handler.
        Me.IdentifierValueText.Visibility = Me.BooleanToVisibility(vis AndAlso
            Not hnd)
        Me.IdentifierValueLabel.Visibility = Me.BooleanToVisibility(hnd)
        Me.SelectIdentifierButton.Visibility = Me.IdentifierValueLabel.Visibility
        Me.IdentifierLabel.Content = ""
        ' Setting Width to MinWidth and then to NaN returns the label to automatic width, sized by
        ' its new content.
        Me.IdentifierLabel.Width = Me.IdentifierLabel.MinWidth
        Me.IdentifierLabel.Width = Double.NaN
        If vis Then
            Me.IdentifierLabel.Content = Me.FormatLabelAppendColon([di].IdentifierName)
        End If

        If hnd Then
            Me.SelectIdentifierButton.Content = [di].IdentifierHandler.SelectButtonCaption
            Me.SelectIdentifierButton.ToolTip = [di].IdentifierHandler.SelectButtonTooltip
            Me.SelectIdentifierButton.Visibility = Windows.Visibility.Visible
            Me.IdentifierValueLabel.Content = Me.SelectedIdentifier([di])
        Else
            Me.SelectIdentifierButton.Visibility = Windows.Visibility.Hidden
            ' Without a handler, the remembered identifier for this data item goes into the text
            ' box. The getter returns Nothing when no identifier is required.
            Me.IdentifierValueText.Text = Me.SelectedIdentifier([di])
        End If

        Me.ItemDataLabel.Visibility = Me.BooleanToVisibility(itm)
        Me.ItemDataTextBox.Visibility = Me.ItemDataLabel.Visibility
        Me.ItemDataFormatLabel.Visibility = Me.ItemDataLabel.Visibility
        Me.ItemDataLabel.Content = ""
        Me.ItemDataLabel.Width = Me.ItemDataLabel.MinWidth
        ' The same width reset as for the identifier label is applied to the item data label.
        Me.ItemDataLabel.Width = Double.NaN
        If itm Then
            Me.ItemDataLabel.Content = Me.FormatLabelAppendColon([di].ItemDataDescription)
            Me.ItemDataFormatLabel.Content = Me.FormatLabelWrapInParentheses([di].ItemDataTypeIdToString)
        End If
    End Sub

    ''' <summary>
    ''' Trims the text and adds a colon unless it already ends with one. For example, "Part Number "
    ''' becomes "Part Number:", "Operator:" is unchanged, and an empty string becomes ":". The
    ''' argument must not be Nothing.
    ''' </summary>
    Private Function FormatLabelAppendColon(ByVal rawContent As String) As String
        Dim trimmedContent As String = rawContent.Trim
        If trimmedContent.Length > 0 AndAlso trimmedContent.Last = ":"c Then Return trimmedContent
        Return String.Concat(trimmedContent, ":")
    End Function

    ''' <summary>
    ''' For example, " Integer " becomes "(Integer)".
    ''' </summary>
    Private Function FormatLabelWrapInParentheses(ByVal rawContent As String) As String
        Dim trimmedContent As String = rawContent.Trim
        Return String.Format("({0})", trimmedContent)
    End Function

    ''' <summary>
    ''' The current session value and value data are read first, because the tree rebuild below can
    ''' select items. Without a current value, the first Open-role value marked as default is
    ''' chosen.
    ''' </summary>
    Private Sub UpdateDataEntryItemsSessionValues(ByVal [di] As MachineEvent.DataItem)
        Dim thisValue As MachineEvent.SessionValue = EventData.SessionValue
        Dim thisData As Object = EventData.ValueData

        If [di] Is Nothing Then Exit Sub

        Dim sl As MachineEvent.SessionList = [di].SessionList
        If sl Is Nothing Then Exit Sub
        sl.Values.Refresh()

        ' If no Open value is marked as default, thisValue stays Nothing and the value data
        ' controls stay hidden.
        If thisValue Is Nothing Then
            For Each v As MachineEvent.SessionValue In sl.Values
                If v.Role = MachineEvent.SessionValue.RoleEnum.Open AndAlso
                        v.IsDefault Then
                    thisValue = v
                    Exit For
                End If
            Next
        End If

        Me.SessionValueLabel.Visibility = Windows.Visibility.Visible
        Me.SessionValueTreeView.Visibility = Windows.Visibility.Visible
        With Me.SessionValueTreeView.Items
            .Clear()
            Dim rls As New MachineEvent.SessionValueRoles
            ' Roles are visited in the order SessionValueRoles lists them. A role node is created
            ' only when at least one value has that role, so empty roles do not appear.
            For Each role As MachineEvent.SessionValue.RoleEnum In rls
                Dim roleDesc As TreeViewItem = Nothing
                For Each v As MachineEvent.SessionValue In sl.Values
                    If v.Role = role Then
                        If roleDesc Is Nothing Then
                            roleDesc = New TreeViewItem
                            roleDesc.Header = role
                            .Add(roleDesc)
                        End If
                        Dim ti As New TreeViewItem
                        ti.Header = v
                        roleDesc.Items.Add(ti)
                        ' The tree selects the node whose value equals the chosen value, so the
                        ' tree shows the restored or default choice.
                        If v.Equals(thisValue) Then ti.IsSelected = True
                    End If
                Next
                If roleDesc IsNot Nothing Then
                    roleDesc.IsExpanded = True
                End If
            Next
        End With

        Me.UpdateDataEntryItemsValueData(thisValue, thisData)
        ' The warning text is updated after the value data, as this runs only for Session data
        ' items.
        Me.UpdateWarningMessage()

    End Sub

    ''' <summary>
    ''' State values are listed flat, without role groups. Unlike sessions, no default is chosen
    ''' when EventData has no state value.
    ''' </summary>
    Private Sub UpdateDataEntryItemsStateValues(ByVal [di] As MachineEvent.DataItem)

        Dim thisValue As MachineEvent.StateValue = EventData.StateValue
        Dim thisData As Object = EventData.ValueData

        If [di] Is Nothing Then Exit Sub

        Dim sl As MachineEvent.StateList = [di].StateList
        If sl Is Nothing Then Exit Sub
        sl.Values.Refresh()

        Me.StateValueLabel.Visibility = Windows.Visibility.Visible
        Me.StateValueTreeView.Visibility = Windows.Visibility.Visible
        With Me.StateValueTreeView.Items
            .Clear()
            For Each v As MachineEvent.StateValue In sl.Values
                Dim vi As New TreeViewItem
                vi.Header = v
                .Add(vi)
                If v.Equals(thisValue) Then vi.IsSelected = True
            Next
        End With


        Me.UpdateDataEntryItemsValueData(thisValue, thisData)

    End Sub

    ''' <summary>
    ''' Every value data control is hidden and emptied first. Only a value that carries data shows
    ''' the label, the format and either the text box or the picklist combo box.
    ''' </summary>
    Private Sub UpdateDataEntryItemsValueData(ByVal thisValue As MachineEvent.ValueBase, ByVal thisData As Object)
        Me.ValueDataLabel.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataLabel.Content = ""
        Me.ValueDataLabel.Width = Me.ValueDataLabel.MinWidth
        Me.ValueDataLabel.Width = Double.NaN
        Me.ValueDataTextBox.Text = ""
        Me.ValueDataTextBox.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataPicklistComboBox.Items.Clear()
        Me.ValueDataPicklistComboBox.Visibility = System.Windows.Visibility.Hidden
        Me.ValueDataFormatLabel.Visibility = System.Windows.Visibility.Hidden

        If thisValue IsNot Nothing AndAlso
                thisValue.HasData Then
            Me.ValueDataFormatLabel.Content = Me.FormatLabelWrapInParentheses(thisValue.DataTypeIdToString)
            Me.ValueDataFormatLabel.Visibility = System.Windows.Visibility.Visible
            Me.ValueDataLabel.Content = Me.FormatLabelAppendColon(thisValue.DataDescription)
            Me.ValueDataLabel.Visibility = System.Windows.Visibility.Visible
            Dim usePicklists As Boolean = False
            Dim pl As MachineEvent.Picklist = Nothing
            Dim pls As MachineEvent.PicklistSelection = thisValue.DataValuePicklistSelection
            If pls IsNot Nothing Then
                pl = pls.SelectedPicklist
            End If
            If pl Is Nothing Then
                Me.ValueDataTextBox.Visibility = System.Windows.Visibility.Visible
            Else
                usePicklists = True
                With Me.ValueDataPicklistComboBox
                    .Visibility = System.Windows.Visibility.Visible
                    .Items.Clear()
                    ' The picklist is enumerated as it is, without the Refresh that
                    ' FillPicklistComboBox performs.
                    For Each v As MachineEvent.PicklistValue In pl
                        .Items.Add(v)
                    Next
                End With
            End If
            ' Earlier data is restored into whichever control is shown. In the combo box it is
            ' matched against item values without regard to case, so "open" selects "Open". Data
            ' with no match is kept as typed text.
            If thisData IsNot Nothing Then
                If usePicklists Then
                    With Me.ValueDataPicklistComboBox
                        For i As Integer = 0 To .Items.Count - 1
                            Dim pv As MachineEvent.PicklistValue = TryCast(.Items(i), MachineEvent.PicklistValue)
                            If pv.Value.Equals(thisData.ToString, StringComparison.CurrentCultureIgnoreCase) Then
                                .SelectedItem = pv
                                Exit For
                            End If
                        Next
                        If .SelectedItem Is Nothing Then .Text = thisData.ToString
                    End With
                Else
                    Me.ValueDataTextBox.Text = thisData.ToString
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing when the data item needs no identifier. Any exception from the keyed lookup
    ''' falls back to the default for the item's identifier type.
    ''' Set SelectedIdentifier(key) if and only if identifier defined by key is fully defined.
    ''' </summary>
    Private Property SelectedIdentifier(ByVal [di] As MachineEvent.DataItem) As Object
        Get
            ' Returns Nothing when the data item is Nothing or needs no identifier.
            If [di] Is Nothing OrElse Not [di].RequiresIdentifier Then Return Nothing

            Dim value As Object = Nothing
            Try
                ' A key the dictionary has never seen makes the indexer throw. The value last set
                ' for any data item of the same identifier type is then returned. For example, a
                ' new data item shares the user chosen for another user-type item.
                value = _selectedIdentifier([di].Key)
            Catch ex As Exception
                value = SelectedIdentifierByTypeId([di].IdentifierObjectTypeId)
            End Try

            Return value

        End Get
        Set(ByVal value As Object)
            If Not di Is Nothing Then
                If di.RequiresIdentifier Then
                    ' Both maps are written, so the newest value for a type also becomes the
                    ' fallback for other data items of that type.
                    SelectedIdentifierByTypeId(di.IdentifierObjectTypeId) = value
                    _selectedIdentifier(di.Key) = value
                End If
            End If
        End Set
    End Property

    Private Property SelectedItemData() As String
        Get
            ' Item data is held only in the text box; this property reads and writes its Text.
            Return Me.ItemDataTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.ItemDataTextBox.Text = value
        End Set
    End Property

#End Region

#End Region

End Class
