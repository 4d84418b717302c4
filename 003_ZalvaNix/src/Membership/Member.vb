Namespace Membership
    ''' <summary>
    ''' An item that can belong to containers. Id is the value its membership tables hold in their
    ''' member id column, so MemberContainers.Refresh looks the containers up by it.
    ''' </summary>
    Public MustInherit Class Member
        Public MustOverride ReadOnly Property Id() As Integer
    End Class
End Namespace
