' Session lists are built from rows of ME2SessionList: SessionLists.LoadFromDataRow picks the
' fields out of a row by column caption and hands them to SessionList.Create, which turns down
' rows without a record id or name. SessionLists also gives the table, id column and container id
' column that the membership code uses to find the lists. A list's values are built on first read
' and then kept.
Imports ZalvaNix.Membership

Namespace MachineEvent
''' <summary>
''' A session list: the Open, Mark and Close values a Session data item offers.
''' </summary>
Public Class SessionList
    Inherits ValueList
    Implements Container

    Private _values As SessionValues = Nothing

    Private Sub New(ByVal recordId As Int32, ByVal name As String, ByVal number As Int32, ByVal isModifiable As Boolean, ByVal isRemovable As Boolean)
        MyBase.New(recordId, name, number, isModifiable, isRemovable)
    End Sub

    Public ReadOnly Property Values() As SessionValues
        Get
            ' Built from this list on the first read and kept for later reads.
            If _values Is Nothing Then _values = SessionValues.Create(Me)
            Return _values
        End Get
    End Property

    Public Shared Function Create(ByVal recordId As Integer, ByVal name As String, ByVal number As Integer, ByVal okToModify As Boolean, ByVal okToRemove As Boolean) As SessionList
        ' As StateList.Create: a record id of 0 or an empty name yields Nothing.
        If recordId <> 0 AndAlso name.Length > 0 Then Return New SessionList(recordId, name, number, okToModify, okToRemove)
        Return Nothing
    End Function

    ''' <summary>
    ''' SessionValues.ItemById reloads the values from the database on each call.
    ''' </summary>
    Public Overrides Function ItemById(ByVal itemId As Integer) As ValueBase
        Return Values.ItemById(itemId)
    End Function
End Class

' aggregator
Public Class SessionLists
    Inherits List(Of SessionList)
    Implements Containers

    ''' <summary>
    ''' The column that names a session list in the membership tables.
    ''' </summary>
    Private Const _containerIdFieldName As String = "SessionListId"
    Private Const _tableName As String = "ME2SessionList"

    Private Sub New()
    End Sub

    Public Shared Function Create() As SessionLists
        Return New SessionLists
    End Function

    Public Function IsValidContainer(ByVal container As Object) As Boolean Implements Containers.IsValidContainer
        ' Nothing is never a valid container; any other object is valid only if it is a
        ' SessionList.
        If container Is Nothing Then Return False
        Return TypeOf container Is SessionList
    End Function

    ReadOnly Property ContainerIdFieldName() As String Implements Containers.ContainerIdFieldName
        Get
            Return _containerIdFieldName
        End Get
    End Property

    ReadOnly Property IdFieldName() As String Implements Containers.IdFieldName
        Get
            ' The RecordId enum name, "RecordId", which is also the column name, so the two stay
            ' in step.
            Return ColumnEnum.RecordId.ToString
        End Get
    End Property

    ReadOnly Property TableName() As String Implements Containers.TableName
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Member names equal the ME2SessionList column names.
    ''' </summary>
    Public Enum ColumnEnum
        RecordId
        Name
        Number
        OkToModify
        OkToRemove
    End Enum

    ''' <summary>
    ''' Columns are matched by caption against the enum names, ignoring case, as in
    ''' StateLists.LoadFromDataRow.
    ''' </summary>
    Function LoadFromDataRow(ByVal dr As DataRow, ByVal dcs As DataColumnCollection) As Container Implements Containers.LoadFromDataRow
        If dr Is Nothing Then Return Nothing
        If dcs Is Nothing Then Return Nothing

        ' These defaults stay when a column is missing or DBNull. A DBNull RecordId leaves 0, so
        ' Create returns Nothing for that row.
        Dim recordId As Integer = 0
        Dim name As String = ""
        Dim number As Integer = 0
        Dim okToModify As Boolean = False
        Dim okToRemove As Boolean = False

        For Each dc As DataColumn In dcs
            For Each co As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                ' A caption such as "recordid" matches RecordId. Columns whose caption matches no
                ' enum member are skipped.
                If co.ToString.Equals(dc.Caption, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim dataValue As Object = dr(dc)
                    If Not IsDBNull(dataValue) Then
                        Select Case co
                            ' A value that is not numeric leaves 0. CInt rounds a fractional
                            ' value, so 7.6 gives 8.
                            Case ColumnEnum.RecordId : If IsNumeric(dataValue) Then recordId = CInt(dataValue)
                            Case ColumnEnum.Name : name = dataValue.ToString
                            Case ColumnEnum.Number : If IsNumeric(dataValue) Then number = CInt(dataValue)
                            ' These have no numeric check, so a value CBool cannot convert throws
                            ' out of this method.
                            Case ColumnEnum.OkToModify : okToModify = CBool(dataValue)
                            Case ColumnEnum.OkToRemove : okToRemove = CBool(dataValue)
                        End Select
                    End If
                End If
            Next
        Next
        ' This can be Nothing, so callers must check the result.
        Return SessionList.Create(recordId, name, number, okToModify, okToRemove)
    End Function
End Class

End Namespace
