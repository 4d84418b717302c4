Namespace MachineEvent
    ''' <summary>
    ''' An item that can have a pick list: a data item (for its identifier or its item data) or a
    ''' session or state value (for its data). The pick list is found through the membership of the
    ''' item's member.
    ''' </summary>
    Public Interface PicklistClient
        Enum ClientTypeEnum
            DataItemIdentifier
            DataItemItemData
            SessionValue
            StateValue
        End Enum

        Function ToMembershipMember() As ZalvaNix.Membership.Member
    End Interface
End Namespace
