' Declares an abstract Member subtype with a Generic, Session or State value-type enumeration.
Namespace MachineEvent
    Public MustInherit Class MdiValue
        Inherits ZalvaNix.Membership.Member
        Public Enum ValueTypeIdEnum
            Generic
            Session
            State
        End Enum
    End Class
End Namespace
