-- Sample content of the Primary database (stand-in database for the OleDb stand-in): three
-- machines, a session data item (Cycle, 101) and a state data item (Machine State, 102) with its
-- state list, state values and a pick list. Codes are the MEvConstants numbers:
-- ValueTypeId Session = 1, State = 2; UtilizationRoleId Information = 0, Production = 1.

INSERT INTO [Connections] ([ID], [Name], [CCLMode]) VALUES
    (1, 'Mill-01', 0),
    (2, 'Lathe-02', 1),
    (3, 'Router-03', 0);

INSERT INTO [ME2DataItem] ([RecordId], [DataItemName], [DataItemNumber], [GroupNumber], [DataItemLabel], [ValueTypeId],
    [RequiresIdentifier], [IdentifierName], [IdentifierObjectTypeId], [IdentifierObjectModeId], [DataItemTypeId],
    [OkToModify], [OkToRemove], [HasItemData], [ItemDataTypeId], [ItemDataDescription], [UtilizationRoleId]) VALUES
    (1, 'Cycle', 101, 1, 'Cycle', 1, 0, '', 0, 0, 0, 1, 0, 0, 0, '', 1),
    (2, 'Machine State', 102, 1, 'State', 2, 0, '', 0, 0, 0, 1, 0, 0, 0, '', 0);

INSERT INTO [ME2StateList] ([RecordId], [Name], [Number], [OkToModify], [OkToRemove]) VALUES
    (1, 'Machine States', 1, 1, 0);

INSERT INTO [ME2StateValue] ([RecordId], [ListRecordId], [ValueNumber], [ButtonLabel], [ValueLabel], [ButtonIsActive],
    [OkToModify], [ValueTypeId], [ValueUnit], [OkToRemove]) VALUES
    (1, 1, 1, 'Running', 'Running', 1, 0, 0, '', 1),
    (2, 1, 2, 'Setup', 'Setup', 0, 0, 0, '', 0),
    (3, 1, 3, 'Down', 'Down', 0, 1, 0, '', 0);

INSERT INTO [ME2StateListME2DataItem] ([StateListId], [DataItemId]) VALUES (1, 2);

INSERT INTO [ME2Picklist] ([RecordId], [Name]) VALUES (1, 'Down reasons');

INSERT INTO [ME2PicklistValue] ([RecordId], [ListRecordId], [Value]) VALUES
    (1, 1, 'Tool change'),
    (2, 1, 'Material'),
    (3, 1, 'Maintenance');

INSERT INTO [ME2PicklistME2StateValue] ([PicklistId], [StateValueId]) VALUES (1, 3);

-- The session list of the Cycle data item (RoleId Open = 0, Mark = 1, Close = 2), users and DNC files.
INSERT INTO [ME2SessionList] ([RecordId], [Name], [Number], [OkToModify], [OkToRemove]) VALUES
    (1, 'Cycle Sessions', 1, 1, 0);

INSERT INTO [ME2SessionValue] ([RecordId], [ListRecordId], [ValueNumber], [ButtonLabel], [ValueLabel], [ButtonIsActive],
    [OkToModify], [ValueTypeId], [ValueUnit], [OkToRemove], [RoleId]) VALUES
    (1, 1, 1, 'Start Cycle', 'Open', 1, 0, 0, '', 1, 0),
    (2, 1, 2, 'Parts Count', 'Count', 0, 1, 1, 'Parts', 0, 1),
    (3, 1, 3, 'End Cycle', 'Close', 1, 0, 0, '', 1, 2);

INSERT INTO [ME2SessionListME2DataItem] ([SessionListId], [DataItemId]) VALUES (1, 1);

INSERT INTO [Users] ([ID], [Name]) VALUES
    (1, 'Operator One'),
    (2, 'Anna Berg');

INSERT INTO [DncFiles] ([ID], [Name], [Version]) VALUES
    (1, 'P1001.nc', '3'),
    (2, 'P2040.nc', '1');

-- Lathe-02 (CCL mode) takes remote request commands: 1 = MachineEvent, 2 = OperatorIdentification.
INSERT INTO [RemoteRequestCommands] ([ConnectionId], [CommandId], [CommandText]) VALUES
    (2, 1, 'MEV'),
    (2, 2, 'OPR');

INSERT INTO [RemoteRequestCommandCommon] ([ConnectionId], [OpenMark], [CloseMark], [ArgumentSeparator], [ArgumentSeparatorEvent]) VALUES
    (2, '(', ')', ',', ';');
