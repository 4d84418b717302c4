''' <summary>
''' Machine event codes. The numbers are stored in the MachEv2 and ME2DataItem columns and are
''' written into SQL, so they must not change. Numbers follow the ZalvaNix enums where one exists
''' (MdiValue.ValueTypeIdEnum, DataItem.ItemDataTypeIdEnum/UtilizationRoleIdEnum/DataItemTypeIdEnum).
''' </summary>
Public Class MEvConstants

    Public Enum EMEvValueTypeId
        Generic = 0
        Session = 1
        State = 2
    End Enum

    ''' <summary>
    ''' Session records: SessionOpen starts a session, SessionMark marks inside it, SessionClose
    ''' ends it. State records: StateBegins, StateEndElapsedTime (carries the state's start).
    ''' </summary>
    Public Enum EMEvValueRoleId
        Unknown = 0
        Start = 1
        StatusTransition = 2
        SessionOpen = 3
        SessionMark = 4
        SessionClose = 5
        StateBegins = 6
        StateEndElapsedTime = 7
        GoodPartEnd = 8
    End Enum

    Public Enum EMEvValueStatusId
        Normal = 0
    End Enum

    Public Enum EMEvDataStatusId
        NotRequired = 0
        Missing = 1
    End Enum

    Public Enum EMEvValueDataTypeId
        Text = 0
        [Integer] = 1
        Float = 2
    End Enum

    Public Enum EMEvItemDataTypeId
        Text = 0
        [Integer] = 1
        Float = 2
    End Enum

    Public Enum EMEvEditStatusId
        Current = 0
        Replaced = 1
    End Enum

    Public Enum EMEvIdentifierStatusId
        NotValidatable = 0
        Valid = 1
    End Enum

    Public Enum EMEvIdentifierObjectTypeId
        None = 0
        DncFile = 1
    End Enum

    Public Enum EMEvIdentifierObjectModeId
        Id = 0
    End Enum

    Public Enum EMEvDataItemTypeId
        Singleton = 0
    End Enum

    Public Enum EMEvDateTimeStampSourceId
        Undefined = 0
    End Enum

    Public Enum EMEvUtilizationRoleId
        Information = 0
        Production = 1
        InterruptedProduction = 2
        PlannedDowntime = 3
        NotScheduledForWork = 4
    End Enum

    Public Shared Function ValueDataTypeName(ByVal enmDataTypeId As EMEvValueDataTypeId) As String
        Return enmDataTypeId.ToString
    End Function

End Class
