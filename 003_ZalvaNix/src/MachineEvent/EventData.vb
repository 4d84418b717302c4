' Holds one pending machine-event selection: a machine tool, a data item, and the identifier, item
' data, session or state value and value data that belong to that item. It can turn the selection
' into a remote request command string, or save it to and restore it from the user profile.
' Setting MachineTool clears DataItem, and setting DataItem clears every dependent field, so
' values must be assigned in the order machine, data item, then details. SaveToProfile writes ids
' under nested section names built by SectionName, and RecoverFromProfile reads them back in the
' same machine-to-value order.
Namespace MachineEvent
Public Class EventData
    ''' <summary>
    ''' Root of every profile section name; SectionName nests the Base, Machine, DataItem and
    ''' ValueItem names under it.
    ''' </summary>
    Private Const _strcSectionPrefix As String = "MDI"
    ''' <summary>
    ''' Joins the parts of a section name, so machine 5 becomes "MDI:Machine:5".
    ''' </summary>
    Private Const _strcSectionDelimiter As String = ":"

#Region "Enumerations"
    ''' <summary>
    ''' EntryName writes the member names verbatim as profile entry names, so renaming a member
    ''' changes its key and previously saved entries are no longer found.
    ''' </summary>
    Private Enum EntryIdEnum
        SelectedMachineId
        DataItemId
        IdentifierDncFile
        IdentifierUser
        IdentifierText
        ItemDataFloat
        ItemDataInteger
        ItemDataText
        ValueTypeId
        ListRecordId
        ValueRecordId
        ValueDataFloat
        ValueDataInteger
        ValueDataText
    End Enum
    ''' <summary>
    ''' Tells SaveToProfile which part of the selection changed. Machine and DataItem save the
    ''' identifier, item data and value; Identifier and ItemData each save only their own part;
    ''' Value and ValueData both save the value object together with its data.
    ''' </summary>
    Public Enum SaveRuleEnum
        Machine
        DataItem
        ItemData
        Identifier
        Value
        ValueData
    End Enum
    ''' <summary>
    ''' Member names appear inside the section names, so renaming one orphans data already saved
    ''' under the old name.
    ''' </summary>
    Private Enum SectionIdEnum
        Base
        Machine
        DataItem
        ValueItem
    End Enum
    ''' <summary>
    ''' Submit appends a time stamp to the event text; Preview and History produce the same text
    ''' without it.
    ''' </summary>
    Public Enum ToStringFormatEnum
        Preview
        Submit
        History
    End Enum
#End Region

#Region "Properties"
    Private _dataItem As DataItem = Nothing
    ''' <summary>
    ''' Any assignment, even of the same item, discards the identifier, item data, session and state
    ''' values and value data, because those are only meaningful for the item they were chosen for.
    ''' </summary>
    Public Property DataItem() As DataItem
        Get
            Return Me._dataItem
        End Get
        Set(Value As DataItem)
            Me.IdentifierObject = Nothing
            Me.IdentifierText = ""
            Me.ItemData = Nothing
            Me.StateValue = Nothing
            Me.SessionValue = Nothing
            Me.ValueData = Nothing
            Me._dataItem = Value
        End Set
    End Property
    Public Property IdentifierObject As IdentifierObjectInterface = Nothing
    Public Property IdentifierText As String = ""
    Private _itemData As Object = Nothing
    ''' <summary>
    ''' Holds a Double, Integer or String according to the data item's ItemDataTypeId;
    ''' SaveToProfileDataItemItemData converts it with CType, so the stored object must be
    ''' convertible to that type.
    ''' </summary>
    Public Property ItemData() As Object
        Get
            Return Me._itemData
        End Get
        Set(Value As Object)
            Me._itemData = Value
        End Set
    End Property
    Public Property LoggedInUserName As String = ""
    Public Property LoggedInWorkstationName As String = ""
    Private _machineTool As MachineTool = Nothing
    ''' <summary>
    ''' Assigning clears DataItem, which in turn clears every dependent field, so a newly chosen
    ''' machine starts with an empty event selection.
    ''' </summary>
    Public Property MachineTool() As MachineTool
        Get
            Return Me._machineTool
        End Get
        Set(Value As MachineTool)
            Me.DataItem = Nothing
            Me._machineTool = Value
        End Set
    End Property
    Public Property SessionValue As SessionValue = Nothing
    Public Property StateValue As StateValue = Nothing
    Private _valueData As Object = Nothing
    ''' <summary>
    ''' Holds a Double, Integer or String chosen by the selected value's DataTypeId, and is only
    ''' written out when that value's HasData is true.
    ''' </summary>
    Public Property ValueData() As Object
        Get
            Return Me._valueData
        End Get
        Set(Value As Object)
            Me._valueData = Value
        End Set
    End Property
#End Region

#Region "Methods"
#Region "ToString Methods"
    ''' <summary>
    ''' The default text is the Submit form, stamped with the current local time.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.ToString(ToStringFormatEnum.Submit, Now)
    End Function
    ''' <summary>
    ''' Removes the machine's event argument separator from a text box so that typed text cannot add
    ''' extra fields to the event command; returns True only when the text was changed.
    ''' </summary>
    Public Function StripDelimiters(tb As System.Windows.Controls.TextBox) As Boolean
        Dim blnRC As Boolean = False
        ' Returns False without touching the box when there is no box or no machine, when remote
        ' request commands are disabled, or when the machine has no command set.
        If (tb Is Nothing) Then Return False

        Dim mt As MachineTool = Me.MachineTool
        If (mt Is Nothing) Then Return False

        If Not mt.IsRemoteRequestCommandEnabled Then Return False

        Dim oRequestCommands As RemoteRequestCommands = mt.RemoteRequestCommands
        If (oRequestCommands Is Nothing) Then Return False
        ' Refreshes the commands before reading CommandCommon, so the separator matches the
        ' machine's current command settings.
        oRequestCommands.Refresh()

        Dim oRequestCommandCommon As RemoteRequestCommandCommon = oRequestCommands.CommandCommon
        '
        ' Remove Argument Separators
        '
        If (tb.Text.Contains(oRequestCommandCommon.ArgumentSeparatorEvent)) Then
            ' Splitting on the separator's characters removes every occurrence of each of those
            ' characters, and joining the pieces with an empty string gives the stripped text; for
            ' example, separator ";" and text "a;b;" give "ab".
            Dim strReplacement As String = String.Join("", tb.Text.Split(oRequestCommandCommon.ArgumentSeparatorEvent.ToCharArray()))
            blnRC = Not strReplacement.Equals(tb.Text, StringComparison.InvariantCultureIgnoreCase)
            If (blnRC) Then
                Dim iPos As Integer
                ' Beeps to signal the rejected input, and saves the caret position before Text is
                ' reassigned so it can be put back afterwards.
                Beep()
                iPos = tb.SelectionStart
                tb.Text = strReplacement
                ' The stripped text is shorter, so a caret that was near the end is clamped to the
                ' new length; for example, caret 5 in text now 3 characters long moves to 3.
                If iPos > tb.Text.Length Then
                    tb.SelectionStart = tb.Text.Length
                Else
                    tb.SelectionStart = iPos
                End If
            End If
        End If

        Return blnRC
    End Function
    ''' <summary>
    ''' Builds OpenMark, then the operator identification command followed by ArgumentSeparator and
    ''' a space when a user is logged in, then the machine event text, then CloseMark. Returns an
    ''' empty string when there is no machine, remote commands are disabled, no data item is
    ''' selected, the machine has no command set, or it defines no machine event command.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As ToStringFormatEnum, ByVal timeStamp As DateTime) As String
        Dim mt As MachineTool = Me.MachineTool
        If (mt Is Nothing) Then Return ""
        If Not mt.IsRemoteRequestCommandEnabled Then Return ""

        Dim di As DataItem = Me.DataItem
        If (di Is Nothing) Then Return ""

        Dim oRequestCommands As RemoteRequestCommands = mt.RemoteRequestCommands
        If (oRequestCommands Is Nothing) Then Return ""
        oRequestCommands.Refresh()

        Dim oRequestCommandCommon As RemoteRequestCommandCommon = oRequestCommands.CommandCommon
        Dim oCommandEvent As RemoteRequestCommand = oRequestCommands.ById(RemoteRequestCommand.CommandIdEnum.MachineEvent)
        If (oCommandEvent Is Nothing) Then Return ""

        ' The operator command may be missing; ToStringOperatorId then yields an empty string, but
        ' the separator and the space are still written.
        Dim oCommandOperator As RemoteRequestCommand = oRequestCommands.ById(RemoteRequestCommand.CommandIdEnum.OperatorIdentification)
        Dim oOperator As User = GlobalData.MyData.ActiveUser
        If (oOperator Is Nothing) Then
            Return String.Format("{0}{1}{2}", _
                                 oRequestCommandCommon.OpenMark, _
                                 Me.ToStringMachineEvent(format, di, oRequestCommandCommon, oCommandEvent, timeStamp), _
                                 oRequestCommandCommon.CloseMark)
        Else
            Return String.Format("{0}{1}{2} {3}{4}", _
                                 oRequestCommandCommon.OpenMark, _
                                 Me.ToStringOperatorId(oOperator, oCommandOperator), _
                                 oRequestCommandCommon.ArgumentSeparator, _
                                 Me.ToStringMachineEvent(format, di, oRequestCommandCommon, oCommandEvent, timeStamp), _
                                 oRequestCommandCommon.CloseMark)
        End If
    End Function
    ''' <summary>
    ''' Yields the command text and the user name separated by a space, or an empty string when
    ''' either argument is missing or the command is not operator identification.
    ''' </summary>
    Private Function ToStringOperatorId(ByVal user As User, command As RemoteRequestCommand) As String
        If User Is Nothing Then Return ""
        If (command Is Nothing) Then Return ""
        If Not command.CommandId = RemoteRequestCommand.CommandIdEnum.OperatorIdentification Then Return ""

        Return String.Format("{0} {1}", command.CommandText, user.UserName)
    End Function
    ''' <summary>
    ''' Builds the event part: command text, a space and the data item label, then optional fields,
    ''' each introduced by ArgumentSeparatorEvent, in a fixed order of identifier, item data, value
    ''' label, value data and time stamp. User-entered text goes through ReplaceArgumentSeparators
    ''' so that it cannot be read as a field boundary.
    ''' </summary>
    Private Function ToStringMachineEvent(ByVal format As ToStringFormatEnum, _
                                        ByVal dataItem As DataItem, _
                                        ByVal common As RemoteRequestCommandCommon, _
                                        ByVal command As RemoteRequestCommand, _
                                        ByVal timeStamp As DateTime) As String
        If (dataItem Is Nothing) Then Return ""
        If (common Is Nothing) Then Return ""
        If (command Is Nothing) Then Return ""
        If Not command.CommandId = RemoteRequestCommand.CommandIdEnum.MachineEvent Then Return ""

        Dim oReturn As System.Text.StringBuilder = New System.Text.StringBuilder

        oReturn.AppendFormat("{0} {1}", command.CommandText, dataItem.DataItemLabel)

        '
        ' Optional Identifier
        '
        If dataItem.RequiresIdentifier Then
            ' DncFile and User identifiers always occupy a field, left empty when no object is
            ' chosen, so later fields keep their positions; NumericString and StringType use the
            ' free text; any other type adds no field.
            Select Case dataItem.IdentifierObjectTypeId
                Case IdentifierObjectInterface.TypeIdEnum.DncFile,
                    IdentifierObjectInterface.TypeIdEnum.User
                    If Not (IdentifierObject Is Nothing) Then
                        oReturn.AppendFormat("{0}{1}", _
                                             common.ArgumentSeparatorEvent, _
                                             IdentifierObject.ToString(dataItem.IdentifierObjectModeId))
                    Else
                        oReturn.Append(common.ArgumentSeparatorEvent)
                    End If
                Case IdentifierObjectInterface.TypeIdEnum.NumericString, IdentifierObjectInterface.TypeIdEnum.StringType
                    oReturn.AppendFormat("{0}{1}", _
                                         common.ArgumentSeparatorEvent, _
                                         common.ReplaceArgumentSeparators(Me.IdentifierText))
            End Select
        End If

        '
        ' Optional User-Provided Data
        '
        If (dataItem.HasItemData) Then
            Dim strItemData As String = ""
            ' Nothing and DBNull both become an empty field, so the field is present whenever the
            ' data item declares item data.
            If Not (ItemData Is Nothing OrElse IsDBNull(ItemData)) Then strItemData = ItemData.ToString
            oReturn.AppendFormat("{0}{1}", _
                                 common.ArgumentSeparatorEvent, _
                                 common.ReplaceArgumentSeparators(strItemData))
        End If

        '
        ' Optional Value
        '
        Dim blnHasData As Boolean = False
        Dim oValue As ValueBase = Nothing
        ' Only Session and State data items carry a value. blnHasData records that one was
        ' expected, so a missing selection still writes an empty placeholder field, while other
        ' value types add nothing.
        Select Case dataItem.ValueTypeId
            Case MdiValue.ValueTypeIdEnum.Session
                oValue = Me.SessionValue
                blnHasData = True
            Case MdiValue.ValueTypeIdEnum.State
                oValue = Me.StateValue
                blnHasData = True
        End Select

        If Not (oValue Is Nothing) Then
            oReturn.AppendFormat("{0}{1}", _
                                 common.ArgumentSeparatorEvent, _
                                 oValue.RemoteRequestCommandLabel)
            ' Value data follows the label only for values that carry data; Nothing or DBNull
            ' gives an empty field.
            If oValue.HasData Then
                Dim strValueData As String = ""
                If Not (ValueData Is Nothing OrElse IsDBNull(ValueData)) Then strValueData = ValueData.ToString
                oReturn.AppendFormat("{0}{1}", _
                                     common.ArgumentSeparatorEvent, _
                                     common.ReplaceArgumentSeparators(strValueData))
            End If
        Else
            If blnHasData Then
                oReturn.Append(common.ArgumentSeparatorEvent)
            End If
        End If

        '
        ' Optional Time Stamp
        '
        Select Case format
            Case ToStringFormatEnum.Submit
                ' The pattern yields eight date digits, a space and six time digits on a 24-hour
                ' clock; only Submit adds it.
                Dim strTimeStamp As String = timeStamp.ToString("yyyyMMdd HHmmss")
                oReturn.AppendFormat("{0}{1}", common.ArgumentSeparatorEvent, strTimeStamp)
        End Select

        Return oReturn.ToString
    End Function
#End Region
#Region "Profile Methods"
#Region "SaveToProfile"
    ''' <summary>
    ''' Saves the machine id in every case, then the data item id and the parts chosen by ruleId;
    ''' does nothing when there is no machine or no profile.
    ''' </summary>
    Public Sub SaveToProfile(ByVal ruleId As SaveRuleEnum)
        If (Me.MachineTool Is Nothing) Then Exit Sub

        Dim oProfile As SfMdi703DbRules.UserProfile = My.Application.DbRulesWrapper.UserProfile
        If (oProfile Is Nothing) Then Exit Sub
        ' Debug.Print runs only in debug builds; it shows where the profile is stored.
        Debug.Print(String.Format("Profile Location: {0}", oProfile.GetStorageLocationDescription))
        oProfile.SaveEntryInteger(SectionName(SectionIdEnum.Base), _
                                  EntryName(EntryIdEnum.SelectedMachineId), _
                                  Me.MachineTool.Id)
        Me.SaveToProfileDataItemDetails(oProfile, ruleId)
    End Sub
    Private Sub SaveToProfileDataItemDetails(oProfile As SfMdi703DbRules.UserProfile, ruleId As SaveRuleEnum)
        Dim di As DataItem = Me.DataItem
        If di Is Nothing Then Exit Sub

        ' The data item id is stored in the machine's own section, so each machine remembers its
        ' last data item separately.
        oProfile.SaveEntryInteger(SectionName(SectionIdEnum.Machine), _
                                      EntryName(EntryIdEnum.DataItemId), _
                                      Me.DataItem.Id)

        ' Three independent Select blocks are used because Machine and DataItem must trigger all
        ' three saves, while each other rule triggers only one.
        Select Case ruleId
            Case SaveRuleEnum.Machine, SaveRuleEnum.DataItem,
                SaveRuleEnum.Identifier
                Me.SaveToProfileDataItemIdentifier(oProfile, di)
        End Select

        Select Case ruleId
            Case SaveRuleEnum.Machine, SaveRuleEnum.DataItem,
                SaveRuleEnum.ItemData
                Me.SaveToProfileDataItemItemData(oProfile, di)
        End Select

        Select Case ruleId
            Case SaveRuleEnum.Machine, SaveRuleEnum.DataItem,
                SaveRuleEnum.Value, SaveRuleEnum.ValueData
                Me.SaveToProfileValue(oProfile, di)
        End Select
    End Sub
    ''' <summary>
    ''' Skips items without item data and an unset ItemData; Float and Integer types are stored as
    ''' numbers, and every other type id is stored as a string under ItemDataText.
    ''' </summary>
    Private Sub SaveToProfileDataItemItemData(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
        With di
            If Not .HasItemData Then Exit Sub
            If Me.ItemData Is Nothing Then Exit Sub
            Dim strSection As String = Me.SectionName(SectionIdEnum.DataItem)
            Select Case di.ItemDataTypeId
                Case DataItem.ItemDataTypeIdEnum.FloatValue
                    oProfile.SaveEntryDouble(strSection, _
                                             EntryName(EntryIdEnum.ItemDataFloat), _
                                             CType(Me.ItemData, Double))
                Case DataItem.ItemDataTypeIdEnum.IntegerValue
                    oProfile.SaveEntryInteger(strSection, _
                                              EntryName(EntryIdEnum.ItemDataInteger), _
                                              CType(Me.ItemData, Integer))
                Case Else
                    oProfile.SaveEntryString(strSection, _
                                             EntryName(EntryIdEnum.ItemDataText), _
                                             CType(Me.ItemData, String))
            End Select

        End With
    End Sub
    ''' <summary>
    ''' DncFile identifiers are stored by file Id and User identifiers by UserId; other types store
    ''' the trimmed text, and blank text is not written, so any text saved earlier remains in the
    ''' profile.
    ''' </summary>
    Private Sub SaveToProfileDataItemIdentifier(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
        With di
            If Not .RequiresIdentifier Then Exit Sub
            Dim strSection As String = Me.SectionName(SectionIdEnum.DataItem)
            Select Case di.IdentifierObjectTypeId
                Case IdentifierObjectInterface.TypeIdEnum.DncFile,
                    IdentifierObjectInterface.TypeIdEnum.User
                    If Not Me.IdentifierObject Is Nothing Then
                        Select Case di.IdentifierObjectTypeId
                            Case IdentifierObjectInterface.TypeIdEnum.DncFile
                                ' TryCast yields Nothing when the identifier object is of another
                                ' kind, and nothing is written then.
                                Dim oDncFile As DncFile = TryCast(Me.IdentifierObject, DncFile)
                                If Not (oDncFile Is Nothing) Then
                                    oProfile.SaveEntryInteger(strSection, _
                                                              EntryName(EntryIdEnum.IdentifierDncFile), _
                                                              oDncFile.Id)
                                End If
                            Case IdentifierObjectInterface.TypeIdEnum.User
                                Dim oUser As User = TryCast(Me.IdentifierObject, User)
                                If Not (oUser Is Nothing) Then
                                    oProfile.SaveEntryInteger(strSection, _
                                                              EntryName(EntryIdEnum.IdentifierUser), _
                                                              oUser.UserId)
                                End If
                        End Select
                    End If
                Case Else
                    Dim strText As String = Me.IdentifierText.Trim
                    If strText.Length > 0 Then
                        oProfile.SaveEntryString(strSection, _
                                                 EntryName(EntryIdEnum.IdentifierText), _
                                                 strText)
                    End If
            End Select

        End With
    End Sub
    ''' <summary>
    ''' Picks the session or state value according to the data item's value type; other types save
    ''' no value.
    ''' </summary>
    Private Sub SaveToProfileValue(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
        Select Case di.ValueTypeId
            Case MdiValue.ValueTypeIdEnum.Session
                SaveToProfileValueObject(oProfile, Me.SessionValue)
            Case MdiValue.ValueTypeIdEnum.State
                SaveToProfileValueObject(oProfile, Me.StateValue)
        End Select
    End Sub
    ''' <summary>
    ''' Stores the value type, list record id and record id in the data item section so that
    ''' recovery can check the type and find the value by id, then writes the typed value data in a
    ''' ValueItem section.
    ''' </summary>
    Private Sub SaveToProfileValueObject(oProfile As SfMdi703DbRules.UserProfile, oValue As ValueBase)
        If (oValue Is Nothing) Then Exit Sub

        Dim strSection As String = Me.SectionName(SectionIdEnum.DataItem)
        oProfile.SaveEntryInteger(strSection, _
                                  EntryName(EntryIdEnum.ValueTypeId), _
                                  oValue.ValueTypeId)
        oProfile.SaveEntryInteger(strSection, _
                                  EntryName(EntryIdEnum.ListRecordId), _
                                  oValue.ListRecordId)
        oProfile.SaveEntryInteger(strSection, _
                                  EntryName(EntryIdEnum.ValueRecordId), _
                                  oValue.RecordId)
        If (oValue.HasData) AndAlso (Not Me.ValueData Is Nothing) Then
            ' Without an explicit value, SectionName(ValueItem) resolves the key through
            ' DataItem.ValueTypeId to the same SessionValue or StateValue passed here, so the
            ' section matches the one RecoverFromProfileValueData builds from the recovered value.
            strSection = Me.SectionName(SectionIdEnum.ValueItem)
            Select Case oValue.DataTypeId
                Case ValueBase.ValueDataTypeIdEnum.FloatValue
                    oProfile.SaveEntryDouble(strSection, _
                                             EntryName(EntryIdEnum.ValueDataFloat), _
                                             CType(Me.ValueData, Double))
                Case ValueBase.ValueDataTypeIdEnum.IntegerValue
                    oProfile.SaveEntryInteger(strSection, _
                                              EntryName(EntryIdEnum.ValueDataInteger), _
                                              CType(Me.ValueData, Integer))
                Case ValueBase.ValueDataTypeIdEnum.TextValue
                    oProfile.SaveEntryString(strSection, _
                                             EntryName(EntryIdEnum.ValueDataText), _
                                             CType(Me.ValueData, String))
            End Select
        End If
    End Sub
#End Region
#Region "RecoverFromProfile"
        ''' <summary>
        ''' Reads the last machine id from the Base section, defaulting to 0 when the entry is
        ''' missing, and passes the lookup result on; a Nothing machine ends recovery after the
        ''' previous selection has been cleared.
        ''' </summary>
        Public Sub RecoverFromProfile()
            Dim oProfile As SfMdi703DbRules.UserProfile = My.Application.DbRulesWrapper.UserProfile
            If (oProfile Is Nothing) Then Exit Sub
            Dim iMachineId As Integer = oProfile.GetEntryInteger(SectionName(SectionIdEnum.Base), _
                                                           EntryName(EntryIdEnum.SelectedMachineId), _
                                                           0)
            Me.RecoverFromProfile(oProfile, GlobalData.MyData.MachineTools.ItemById(iMachineId))
        End Sub
        ''' <summary>
        ''' Restores the given machine's saved data item and details without reading the saved
        ''' machine id.
        ''' </summary>
        Public Sub RecoverFromProfile(mt As MachineTool)
            Dim oProfile As SfMdi703DbRules.UserProfile = My.Application.DbRulesWrapper.UserProfile
            If (oProfile Is Nothing) Then Exit Sub
            Me.RecoverFromProfile(oProfile, mt)
        End Sub
        ''' <summary>
        ''' Assigns the data item, which clears its dependent fields, then restores them from the
        ''' section of the current machine and this item.
        ''' </summary>
        Public Sub RecoverFromProfile(di As DataItem)
            Dim oProfile As SfMdi703DbRules.UserProfile = My.Application.DbRulesWrapper.UserProfile
            If (oProfile Is Nothing) Then Exit Sub
            Me.RecoverFromProfile(oProfile, di)
        End Sub
        Private Sub RecoverFromProfile(oProfile As SfMdi703DbRules.UserProfile, mt As MachineTool)
            ' Assigned before the Nothing check so that a missing machine still clears the
            ' previous selection.
            Me.MachineTool = mt
            If (mt Is Nothing) Then Exit Sub
            Me.RecoverFromProfileMachineDetails(oProfile)
        End Sub
        Private Sub RecoverFromProfile(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
            Me.DataItem = di
            Me.RecoverFromProfileDataItemDetails(oProfile, di)
        End Sub
        Private Sub RecoverFromProfileMachineDetails(oProfile As SfMdi703DbRules.UserProfile)
            Dim strSection As String = SectionName(SectionIdEnum.Machine)
            Dim iDataItemId As Integer = oProfile.GetEntryInteger(strSection, _
                                                                  EntryName(EntryIdEnum.DataItemId), _
                                                                  0)
            With GlobalData.MyData.DataItems
                ' Refreshes the data item list first so that an item added since the last load can
                ' be found by id.
                .Refresh()
                Me.DataItem = .ItemById(iDataItemId)
            End With
            Me.RecoverFromProfileDataItemDetails(oProfile, Me.DataItem)
        End Sub
        ''' <summary>
        ''' Identifier, item data and value are restored in that order; all three need DataItem
        ''' already set, because SectionName reads Me.DataItem.Id.
        ''' </summary>
        Private Sub RecoverFromProfileDataItemDetails(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
            If (di Is Nothing) Then Exit Sub
            Me.RecoverFromProfileDataItemIdentifier(oProfile)
            Me.RecoverFromProfileDataItemItemData(oProfile)
            Me.RecoverFromProfileValue(oProfile, di)
        End Sub
        Private Sub RecoverFromProfileValue(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
            Select Case di.ValueTypeId
                Case MdiValue.ValueTypeIdEnum.Session, _
                    MdiValue.ValueTypeIdEnum.State
                    Me.RecoverFromProfileValueObject(oProfile, di)
            End Select
        End Sub
        ''' <summary>
        ''' Skips recovery when the stored value type differs from the data item's current type, for
        ''' example a Session id saved before the item became State, so a record id is never looked
        ''' up in the wrong list.
        ''' </summary>
        Private Sub RecoverFromProfileValueObject(oProfile As SfMdi703DbRules.UserProfile, di As DataItem)
            Dim strSection As String = SectionName(SectionIdEnum.DataItem)
            Dim iValueTypeId As ValueBase.ValueTypeIdEnum = oProfile.GetEntryInteger(strSection, _
                                                                        EntryName(EntryIdEnum.ValueTypeId), _
                                                                        0)
            If Not di.ValueTypeId = iValueTypeId Then Exit Sub

            Dim iListRecordId As Integer = oProfile.GetEntryInteger(strSection, _
                                                                   EntryName(EntryIdEnum.ListRecordId), _
                                                                   0)
            Dim oList As ValueList = Nothing
            Select Case di.ValueTypeId
                Case MdiValue.ValueTypeIdEnum.Session
                    oList = di.SessionList
                Case MdiValue.ValueTypeIdEnum.State
                    oList = di.StateList
                Case Else
                    Exit Sub
            End Select
            If (oList Is Nothing) Then Exit Sub

            Dim iRecordId As Integer = oProfile.GetEntryInteger(strSection, _
                                                                    EntryName(EntryIdEnum.ValueRecordId), _
                                                                    0)
            ' The record id is looked up in the data item's own session or state list; no match
            ' leaves the value unset.
            Dim oValue As ValueBase = oList.ItemById(iRecordId)
            If (oValue Is Nothing) Then Exit Sub

            ' Assigned according to the found value's own type, which the earlier check has made
            ' equal to the data item's type.
            Select Case oValue.ValueTypeId
                Case MdiValue.ValueTypeIdEnum.Session
                    Me.SessionValue = oValue
                Case MdiValue.ValueTypeIdEnum.State
                    Me.StateValue = oValue
            End Select

            If oValue.HasData Then
                ' Passing oValue explicitly makes the ValueItem section use this value's Key.
                Me.ValueData = Me.RecoverFromProfileValueData(oProfile, oValue)
            End If
        End Sub
        ''' <summary>
        ''' Public entry for reading a value's saved data; returns Nothing when no profile is
        ''' available.
        ''' </summary>
        Public Function RecoverFromProfileValueData(ByVal v As ValueBase) As Object
            Dim oProfile As SfMdi703DbRules.UserProfile = My.Application.DbRulesWrapper.UserProfile
            If (oProfile Is Nothing) Then Return Nothing
            Return RecoverFromProfileValueData(oProfile, v)
        End Function
        ''' <summary>
        ''' Reads the saved data in the type matching DataTypeId, defaulting to 0 or an empty string
        ''' when the entry is missing; no value, no data or an unlisted data type all give an empty
        ''' string.
        ''' </summary>
        Private Function RecoverFromProfileValueData(ByVal oProfile As SfMdi703DbRules.UserProfile, ByVal v As ValueBase) As Object
            If (v Is Nothing) Then Return ""
            If Not v.HasData Then Return ""

            ' The section is built from v's Key, so each value keeps its own saved data; machine
            ' 5, item 12 and key k give "MDI:Machine:5:DataItem:12:ValueItem:k".
            Dim strSection As String = SectionName(SectionIdEnum.ValueItem, v)
            Select Case v.DataTypeId
                Case ValueBase.ValueDataTypeIdEnum.FloatValue
                    Return oProfile.GetEntryDouble(strSection, EntryName(EntryIdEnum.ValueDataFloat), 0)
                Case ValueBase.ValueDataTypeIdEnum.IntegerValue
                    Return oProfile.GetEntryInteger(strSection, EntryName(EntryIdEnum.ValueDataInteger), 0)
                Case ValueBase.ValueDataTypeIdEnum.TextValue
                    Return oProfile.GetEntryString(strSection, EntryName(EntryIdEnum.ValueDataText), "")
            End Select

            Return ""
        End Function
        Private Sub RecoverFromProfileDataItemItemData(oProfile As SfMdi703DbRules.UserProfile)
            ' Cleared first, so an item without item data, or with a type other than Float,
            ' Integer or Text, ends with ItemData set to Nothing.
            Me.ItemData = Nothing
            With Me.DataItem
                If Not .HasItemData Then Exit Sub

                Dim strSection As String = Me.SectionName(SectionIdEnum.DataItem)

                Select Case .ItemDataTypeId
                    Case DataItem.ItemDataTypeIdEnum.FloatValue
                        Me.ItemData = oProfile.GetEntryDouble(strSection, _
                                                              EntryName(EntryIdEnum.ItemDataFloat), _
                                                              0)
                    Case DataItem.ItemDataTypeIdEnum.IntegerValue
                        Me.ItemData = oProfile.GetEntryInteger(strSection, _
                                                               EntryName(EntryIdEnum.ItemDataInteger), _
                                                               0)
                    Case DataItem.ItemDataTypeIdEnum.TextValue
                        Me.ItemData = oProfile.GetEntryString(strSection, _
                                                              EntryName(EntryIdEnum.ItemDataText), _
                                                              "")
                End Select
            End With
        End Sub
        ''' <summary>
        ''' Restores the identifier for the current data item: a DncFile id is looked up in the file
        ''' list, the user list is refreshed before a user id is looked up, and other types take the
        ''' saved text.
        ''' </summary>
        Private Sub RecoverFromProfileDataItemIdentifier(oProfile As SfMdi703DbRules.UserProfile)
            Try
                With Me.DataItem
                    If .RequiresIdentifier Then
                        Dim strSection As String = SectionName(SectionIdEnum.DataItem)
                        Select Case .IdentifierObjectTypeId
                            Case IdentifierObjectInterface.TypeIdEnum.DncFile
                                Dim iDncFileId As Integer = _
                                    oProfile.GetEntryInteger(strSection, _
                                                             EntryName(EntryIdEnum.IdentifierDncFile), _
                                                             0)
                                Me.IdentifierObject = GlobalData.MyData.DncFiles.ItemById(iDncFileId)
                            Case IdentifierObjectInterface.TypeIdEnum.User
                                Dim iUserId As Integer = oProfile.GetEntryInteger(strSection, _
                                                                               EntryName(EntryIdEnum.IdentifierUser), _
                                                                               0)
                                With GlobalData.MyData.Users
                                    .Refresh()
                                    Me.IdentifierObject = .ById(iUserId)
                                End With
                            Case Else
                                Me.IdentifierText = oProfile.GetEntryString( _
                                    strSection, _
                                    EntryName(EntryIdEnum.IdentifierText), _
                                    "")
                        End Select
                    Else
                        Me.IdentifierObject = Nothing
                        Me.IdentifierText = ""
                    End If
                End With
            Catch ex As Exception
                ' Any failure during the lookup leaves no identifier: the object is cleared and
                ' the text is set to Nothing.
                Me.IdentifierObject = Nothing
                Me.IdentifierText = Nothing
            End Try
        End Sub
#End Region
#Region "Profile Name Methods"
    ''' <summary>
    ''' Shorthand for sections that need no explicit value key.
    ''' </summary>
    Private Function SectionName(enmSectionId As SectionIdEnum) As String
        Return SectionName(enmSectionId, Nothing)
    End Function
    ''' <summary>
    ''' Builds nested names by recursion: Base gives "MDI:Base" and Machine gives
    ''' "MDI:Machine:&lt;machine Id&gt;". DataItem appends ":DataItem:&lt;item Id&gt;" to the
    ''' machine name, and ValueItem appends ":ValueItem:&lt;key&gt;" to the data item name. For
    ''' example, machine 5 and item 12 give "MDI:Machine:5:DataItem:12". Machine, DataItem and
    ''' ValueItem all require MachineTool, and the last two also require DataItem.
    ''' </summary>
    Private Function SectionName(enmSectionId As SectionIdEnum, v As ValueBase) As String
        ' An undefined numeric id yields a generic name ending in the number, for example 9 gives
        ' "MDIGenericSection:9".
        If Not [Enum].IsDefined(GetType(SectionIdEnum), enmSectionId) Then
            Return String.Concat("MDIGenericSection:", enmSectionId)
        End If

        Select Case enmSectionId
            Case SectionIdEnum.ValueItem
                ' Without an explicit value, the key comes from the current session or state
                ' value; when none is selected, the name ends in 0.
                If (v Is Nothing) Then
                    Select Case Me.DataItem.ValueTypeId
                        Case MdiValue.ValueTypeIdEnum.Session
                            v = Me.SessionValue
                        Case MdiValue.ValueTypeIdEnum.State
                            v = Me.StateValue
                    End Select
                End If
                If (v Is Nothing) Then
                    Return String.Concat(SectionName(SectionIdEnum.DataItem), _
                                         _strcSectionDelimiter, _
                                         enmSectionId.ToString, _
                                         _strcSectionDelimiter, _
                                         0)
                Else
                    Return String.Concat(SectionName(SectionIdEnum.DataItem), _
                                         _strcSectionDelimiter, _
                                         enmSectionId.ToString, _
                                         _strcSectionDelimiter, _
                                         v.Key)
                End If
            Case SectionIdEnum.DataItem
                Return String.Concat(SectionName(SectionIdEnum.Machine), _
                                     _strcSectionDelimiter, _
                                     enmSectionId.ToString, _
                                     _strcSectionDelimiter, _
                                     Me.DataItem.Id)
            Case SectionIdEnum.Machine
                Return String.Concat(_strcSectionPrefix, _
                                     _strcSectionDelimiter, _
                                     enmSectionId.ToString, _
                                     _strcSectionDelimiter, _
                                     Me.MachineTool.Id)
            Case Else
                Return String.Concat(_strcSectionPrefix, _
                                     _strcSectionDelimiter, _
                                     enmSectionId.ToString)
        End Select
    End Function
    ''' <summary>
    ''' Entry names are the enum member names, such as "DataItemId"; an undefined number gives
    ''' "Entry:" followed by that number.
    ''' </summary>
    Private Function EntryName(enmEntryId As EntryIdEnum) As String
        If Not [enum].IsDefined(GetType(EntryIdEnum), enmEntryId) Then
            Return String.Concat("Entry:", _
                                  enmEntryId)
        End If
        Return enmEntryId.ToString
    End Function
#End Region
#End Region
#End Region
End Class
End Namespace
