' Each StateList is built from one ME2StateList row: StateLists.LoadFromDataRow collects the
' columns named in its ColumnEnum and passes them to StateList.Create, which returns Nothing
' unless the record id is nonzero and the name is non-empty. A StateList builds its StateValues
' collection on first use of Values and hands ItemById lookups to it. That collection reloads from
' the database on each lookup. StateLists also answers the Containers interface with its table
' name, id field name and container id field name.
Imports System.Windows
Imports ZalvaNix.Membership

Namespace MachineEvent
Public Class StateList
    Inherits ValueList
    Implements Container

    ''' <summary>
    ''' Stays Nothing until Values is first read, so building a list runs no query.
    ''' </summary>
    Private _values As StateValues = Nothing

    Private Sub New(ByVal recordId As Int32, ByVal name As String, ByVal number As Int32, ByVal isModifiable As Boolean, ByVal isRemovable As Boolean)
        MyBase.New(recordId, name, number, isModifiable, isRemovable)
    End Sub

    Public ReadOnly Property Values() As StateValues
        Get
            ' Created lazily with this list as owner; the collection starts empty and is filled
            ' only when its Refresh runs, which its ItemById triggers.
            If _values Is Nothing Then _values = StateValues.Create(Me)
            Return _values
        End Get
    End Property

    ''' <summary>
    ''' A RecordId of 0, or a Name that is empty or was DBNull (left as ""), gives Nothing instead
    ''' of a list. Name must not be Nothing, since its Length is read.
    ''' </summary>
    Public Shared Function Create(ByVal recordId As Integer, ByVal name As String, ByVal number As Integer, ByVal okToModify As Boolean, ByVal okToRemove As Boolean) As StateList
        If recordId <> 0 AndAlso name.Length > 0 Then Return New StateList(recordId, name, number, okToModify, okToRemove)
        Return Nothing
    End Function

    ''' <summary>
    ''' StateValues.ItemById reloads the values from the database before the lookup and returns
    ''' Nothing for an unknown id.
    ''' </summary>
    Public Overrides Function ItemById(ByVal itemId As Integer) As ValueBase
        Return Values.ItemById(itemId)
    End Function
End Class

' aggregator
Public Class StateLists
    Inherits List(Of StateList)
    Implements Containers

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty collection; the factory itself adds no rows.
    ''' </summary>
    Public Shared Function Create() As StateLists
        Return New StateLists
    End Function

    Public Sub Refresh()
        Try
            Throw New ApplicationException("Exception Occured")
        Catch ex As Exception
            MessageBox.Show("Refresh state lists not implemented yet")
        End Try
    End Sub

    Private Const _containerIdFieldName As String = "StateListId"
    Private Const _tableName As String = "ME2StateList"

    ' Containers Interface
    Public Function IsValidContainer(ByVal container As Object) As Boolean Implements Containers.IsValidContainer
        ' Only StateList instances pass; Nothing and any other type give False.
        If container Is Nothing Then Return False
        Return TypeOf container Is StateList
    End Function

    ReadOnly Property ContainerIdFieldName() As String Implements Containers.ContainerIdFieldName
        Get
            Return _containerIdFieldName
        End Get
    End Property

    ReadOnly Property IdFieldName() As String Implements Containers.IdFieldName
        Get
            ' Yields the text "RecordId", so the id column name follows the enum member name.
            Return ColumnEnum.RecordId.ToString
        End Get
    End Property

    ReadOnly Property TableName() As String Implements Containers.TableName
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Member names double as column captions: LoadFromDataRow matches them against each DataColumn
    ''' caption ignoring case, so renaming a member changes which column it reads.
    ''' </summary>
    Public Enum ColumnEnum
        RecordId
        Name
        Number
        OkToModify
        OkToRemove
    End Enum

    Function LoadFromDataRow(ByVal dr As DataRow, ByVal dcs As DataColumnCollection) As Container Implements Containers.LoadFromDataRow
        ' Returns Nothing when either argument is Nothing or when StateList.Create rejects the
        ' values gathered from the row.
        If dr Is Nothing Then Return Nothing
        If dcs Is Nothing Then Return Nothing

        Dim recordId As Integer = 0
        Dim name As String = ""
        Dim number As Integer = 0
        Dim okToModify As Boolean = False
        Dim okToRemove As Boolean = False

        ' Every column is checked against every enum name. Columns that match none are ignored,
        ' and DBNull keeps the default, so a row without a Name value ends with "" and is
        ' rejected.
        For Each dc As DataColumn In dcs
            For Each co As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                If co.ToString.Equals(dc.Caption, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim dataValue As Object = dr(dc)
                    If Not IsDBNull(dataValue) Then
                        Select Case co
                            ' IsNumeric guards the conversion, so non-numeric text leaves 0. CInt
                            ' rounds fractions to even, e.g. 2.5 becomes 2.
                            Case ColumnEnum.RecordId : If IsNumeric(dataValue) Then recordId = CInt(dataValue)
                            Case ColumnEnum.Name : name = dataValue.ToString
                            Case ColumnEnum.Number : If IsNumeric(dataValue) Then number = CInt(dataValue)
                            ' CBool has no guard, so a value it cannot convert raises an exception
                            ' out of this method.
                            Case ColumnEnum.OkToModify : okToModify = CBool(dataValue)
                            Case ColumnEnum.OkToRemove : okToRemove = CBool(dataValue)
                        End Select
                    End If
                End If
            Next
        Next
        Return StateList.Create(recordId, name, number, okToModify, okToRemove)
    End Function
End Class

End Namespace
