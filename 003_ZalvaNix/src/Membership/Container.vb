Namespace Membership
    ''' <summary>
    ''' Marks an item that holds members, such as a pick list or a state list.
    ''' </summary>
    Public Interface Container
    End Interface
End Namespace
