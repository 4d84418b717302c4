Namespace Membership
    ''' <summary>
    ''' A set of members: the table holding them, its id column, and the column that names a member
    ''' in the membership tables.
    ''' </summary>
    Public Interface Members
        Function IsValidMember(ByVal member As Object) As Boolean
        ReadOnly Property IdFieldName() As String
        ReadOnly Property MemberIdFieldName() As String
        ReadOnly Property TableName() As String
    End Interface
End Namespace
