Namespace MachineEvent
    Public Class MdiValue
        ''' <summary>
        ''' Generic is the enum's zero value, so an unassigned field holds it.
        ''' </summary>
        Public Enum ValueTypeIdEnum
            Generic
            Session
            State
        End Enum
    End Class
End Namespace
