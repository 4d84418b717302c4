Option Strict On
Option Explicit On

''' <summary>
''' An item that can belong to containers through a membership table. ItemId is the value stored
''' in the table's item id column.
''' </summary>
Public Interface IMemberItem
    ReadOnly Property ItemId As Integer
End Interface

''' <summary>
''' The set of member items of one kind, and the table and column names that describe them.
''' </summary>
Public Interface IMemberItems
    ReadOnly Property TableName As String
    ReadOnly Property IdField As String
    ReadOnly Property ItemIdField As String
    ReadOnly Property TypeName As String
    ReadOnly Property TypeNamePlural As String
    Function IsMemberItem(ByVal obj As Object) As Boolean
    Function ItemById(ByVal intId As Integer) As IMemberItem
    Function ItemByDataItemNumber(ByVal intId As Integer) As IMemberItem
End Interface
