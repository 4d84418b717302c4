Namespace Membership
    ''' <summary>
    ''' A set of containers: the table holding them, its id column, the column that names a container
    ''' in the membership tables, and how one container is built from a row of the table.
    ''' </summary>
    Public Interface Containers
        ReadOnly Property ContainerIdFieldName() As String
        ReadOnly Property IdFieldName() As String
        ReadOnly Property TableName() As String
        Function IsValidContainer(ByVal container As Object) As Boolean
        Function LoadFromDataRow(ByVal dr As System.Data.DataRow, ByVal dcs As System.Data.DataColumnCollection) As Container
    End Interface
End Namespace
