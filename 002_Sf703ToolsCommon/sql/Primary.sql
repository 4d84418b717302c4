-- Primary database (SQLite DDL): machines and the machine-event configuration (data items, state
-- lists and values, pick lists and the membership link tables). Table and column names are spelled
-- exactly as the code spells them. Types: INTEGER (Int64), DOUBLE, TEXT; booleans are INTEGER 0/1;
-- dates are TEXT 'yyyy-MM-dd HH:mm:ss'.

-- Machines (MachineTools.Refresh: ID, Name, CCLMode).
CREATE TABLE [Connections] (
    [ID] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL UNIQUE,
    [CCLMode] INTEGER NOT NULL DEFAULT 0
);

-- Machine-event data items (MEvDataItems, ZalvaNix DataItems). ValueTypeId, DataItemTypeId,
-- ItemDataTypeId, UtilizationRoleId... hold the MEvConstants numbers.
CREATE TABLE [ME2DataItem] (
    [RecordId] INTEGER PRIMARY KEY,
    [DataItemName] TEXT NOT NULL,
    [DataItemNumber] INTEGER NOT NULL UNIQUE,
    [GroupNumber] INTEGER NOT NULL DEFAULT 0,
    [DataItemLabel] TEXT NOT NULL DEFAULT '',
    [ValueTypeId] INTEGER NOT NULL DEFAULT 0,
    [RequiresIdentifier] INTEGER NOT NULL DEFAULT 0,
    [IdentifierName] TEXT NOT NULL DEFAULT '',
    [IdentifierObjectTypeId] INTEGER NOT NULL DEFAULT 0,
    [IdentifierObjectModeId] INTEGER NOT NULL DEFAULT 0,
    [DataItemTypeId] INTEGER NOT NULL DEFAULT 0,
    [OkToModify] INTEGER NOT NULL DEFAULT 1,
    [OkToRemove] INTEGER NOT NULL DEFAULT 1,
    [HasItemData] INTEGER NOT NULL DEFAULT 0,
    [ItemDataTypeId] INTEGER NOT NULL DEFAULT 0,
    [ItemDataDescription] TEXT NOT NULL DEFAULT '',
    [UtilizationRoleId] INTEGER NOT NULL DEFAULT 0
);

-- State lists (MEvStateLists, ZalvaNix StateLists).
CREATE TABLE [ME2StateList] (
    [RecordId] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL,
    [Number] INTEGER NOT NULL,
    [OkToModify] INTEGER NOT NULL DEFAULT 1,
    [OkToRemove] INTEGER NOT NULL DEFAULT 1
);

-- The values of a state list. ValueNumber is the state's number, stored as ValueValueId in MachEv2.
CREATE TABLE [ME2StateValue] (
    [RecordId] INTEGER PRIMARY KEY,
    [ListRecordId] INTEGER NOT NULL REFERENCES [ME2StateList] ([RecordId]),
    [ValueNumber] INTEGER NOT NULL,
    [ButtonLabel] TEXT NOT NULL DEFAULT '',
    [ValueLabel] TEXT NOT NULL DEFAULT '',
    [ButtonIsActive] INTEGER NOT NULL DEFAULT 0,
    [OkToModify] INTEGER NOT NULL DEFAULT 0,
    [ValueTypeId] INTEGER NOT NULL DEFAULT 0,
    [ValueUnit] TEXT NOT NULL DEFAULT '',
    [OkToRemove] INTEGER NOT NULL DEFAULT 0
);

-- Pick lists (ZalvaNix Picklists) and their values.
CREATE TABLE [ME2Picklist] (
    [RecordId] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL
);

CREATE TABLE [ME2PicklistValue] (
    [RecordId] INTEGER PRIMARY KEY,
    [ListRecordId] INTEGER NOT NULL REFERENCES [ME2Picklist] ([RecordId]),
    [Value] TEXT NOT NULL
);

-- Membership link tables: named containers table & members table & subtype, one row per link.
CREATE TABLE [ME2StateListME2DataItem] (
    [StateListId] INTEGER NOT NULL,
    [DataItemId] INTEGER NOT NULL,
    PRIMARY KEY ([StateListId], [DataItemId])
);

CREATE TABLE [ME2PicklistME2DataItemIdentifier] (
    [PicklistId] INTEGER NOT NULL,
    [DataItemId] INTEGER NOT NULL,
    PRIMARY KEY ([PicklistId], [DataItemId])
);

CREATE TABLE [ME2PicklistME2DataItemItemData] (
    [PicklistId] INTEGER NOT NULL,
    [DataItemId] INTEGER NOT NULL,
    PRIMARY KEY ([PicklistId], [DataItemId])
);

CREATE TABLE [ME2PicklistME2StateValue] (
    [PicklistId] INTEGER NOT NULL,
    [StateValueId] INTEGER NOT NULL,
    PRIMARY KEY ([PicklistId], [StateValueId])
);

-- Session lists (ZalvaNix SessionLists) and their values. A value's RoleId is its
-- SessionValue.RoleEnum number: Open = 0, Mark = 1, Close = 2. The other value columns mean what
-- they mean in ME2StateValue.
CREATE TABLE [ME2SessionList] (
    [RecordId] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL,
    [Number] INTEGER NOT NULL,
    [OkToModify] INTEGER NOT NULL DEFAULT 1,
    [OkToRemove] INTEGER NOT NULL DEFAULT 1
);

CREATE TABLE [ME2SessionValue] (
    [RecordId] INTEGER PRIMARY KEY,
    [ListRecordId] INTEGER NOT NULL REFERENCES [ME2SessionList] ([RecordId]),
    [ValueNumber] INTEGER NOT NULL,
    [ButtonLabel] TEXT NOT NULL DEFAULT '',
    [ValueLabel] TEXT NOT NULL DEFAULT '',
    [ButtonIsActive] INTEGER NOT NULL DEFAULT 0,
    [OkToModify] INTEGER NOT NULL DEFAULT 0,
    [ValueTypeId] INTEGER NOT NULL DEFAULT 0,
    [ValueUnit] TEXT NOT NULL DEFAULT '',
    [OkToRemove] INTEGER NOT NULL DEFAULT 0,
    [RoleId] INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE [ME2SessionListME2DataItem] (
    [SessionListId] INTEGER NOT NULL,
    [DataItemId] INTEGER NOT NULL,
    PRIMARY KEY ([SessionListId], [DataItemId])
);

CREATE TABLE [ME2PicklistME2SessionValue] (
    [PicklistId] INTEGER NOT NULL,
    [SessionValueId] INTEGER NOT NULL,
    PRIMARY KEY ([PicklistId], [SessionValueId])
);

-- Identifier objects (ZalvaNix Users and DncFiles).
CREATE TABLE [Users] (
    [ID] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL
);

CREATE TABLE [DncFiles] (
    [ID] INTEGER PRIMARY KEY,
    [Name] TEXT NOT NULL,
    [Version] TEXT NOT NULL DEFAULT ''
);

-- Remote request commands a machine takes (RemoteRequestCommands.Refresh), keyed by Connections.ID:
-- the command texts (CommandId = RemoteRequestCommand.CommandIdEnum) and the marks that frame them.
CREATE TABLE [RemoteRequestCommands] (
    [ConnectionId] INTEGER NOT NULL,
    [CommandId] INTEGER NOT NULL,
    [CommandText] TEXT NOT NULL,
    PRIMARY KEY ([ConnectionId], [CommandId])
);

CREATE TABLE [RemoteRequestCommandCommon] (
    [ConnectionId] INTEGER PRIMARY KEY,
    [OpenMark] TEXT NOT NULL,
    [CloseMark] TEXT NOT NULL,
    [ArgumentSeparator] TEXT NOT NULL,
    [ArgumentSeparatorEvent] TEXT NOT NULL
);
