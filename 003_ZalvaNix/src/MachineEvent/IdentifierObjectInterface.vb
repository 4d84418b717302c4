Namespace MachineEvent
    ''' <summary>
    ''' An object that identifies a machine event (a user or a DNC file). ToString(mode) gives the
    ''' text written into the command: the id for mode Id, otherwise the name.
    ''' </summary>
    Public Interface IdentifierObjectInterface
        ''' <summary>
        ''' Stored in ME2DataItem.IdentifierObjectTypeId; None and DncFile have the numbers of
        ''' MEvConstants.EMEvIdentifierObjectTypeId.
        ''' </summary>
        Enum TypeIdEnum
            None = 0
            DncFile = 1
            User = 2
            NumericString = 3
            StringType = 4
        End Enum

        Enum ModeIdEnum
            Id = 0
            Name = 1
        End Enum

        Overloads Function ToString(ByVal mode As ModeIdEnum) As String
    End Interface
End Namespace
