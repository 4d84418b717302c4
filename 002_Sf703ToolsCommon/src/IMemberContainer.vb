Option Strict On
Option Explicit On

''' <summary>
''' A container that member items belong to, such as a state list.
''' </summary>
Public Interface IMemberContainer
    Inherits IEquatable(Of IMemberContainer)
    ReadOnly Property ContainerId As Integer
    ReadOnly Property ContainerKey As String
    ReadOnly Property ContainerName As String
    ReadOnly Property ContainerTypeName As String
    Function IsMemberContainer(ByVal obj As Object) As Boolean
    Function IsValidType(ByVal obj As Object) As Boolean
End Interface

''' <summary>
''' The set of containers of one kind, and the table and column names that describe them.
''' ContainerIdField names the container's column in the membership table.
''' </summary>
Public Interface IMemberContainers
    ReadOnly Property TableName As String
    ReadOnly Property IdField As String
    ReadOnly Property ContainerIdField As String
    ReadOnly Property TypeName As String
    ReadOnly Property TypeNamePlural As String
    Function IsMemberContainer(ByVal obj As Object) As Boolean
    Function ContainerById(ByVal intId As Integer) As IMemberContainer
End Interface
