' Loads named picklists and their values from two database tables. Picklists serves the Membership
' code as a descriptor: it names the picklist table and its id fields, and LoadFromDataRow turns
' one row into a Picklist through Picklist.Create. Create trims and checks the name, then calls
' Refresh. Refresh queries the value table for rows whose ListRecordId equals the picklist's
' RecordId. Each row becomes a PicklistValue, and only rows passing IsValid are kept, both in list
' order and in the ById dictionary.
Imports System.Collections.Generic
Imports System.Windows
Imports ZalvaNix.Membership

Namespace MachineEvent
''' <summary>
''' Holds the same PicklistValue objects twice: in the inherited list, sorted by Value as the query
''' returns them, and in ById keyed by RecordId. Refresh is the only code here that fills both, and
''' it clears both first.
''' </summary>
Public Class Picklist
    Inherits List(Of PicklistValue)
    Implements Membership.Container

    ' ====================================================================================================
    ' ====================================================================================================
    ' NESTED CLASS FOR EXPOSING ENCAPSULATED PICKLIST ITEMS AND THEIR PROPERTIES

    Public Class PicklistValuesById
        Inherits Dictionary(Of Integer, PicklistValue)
    End Class ' PicklistValuesById
    ' ====================================================================================================
    ' ====================================================================================================


    Private _byId As New PicklistValuesById
    ''' <summary>
    ''' These defaults stay in place only for the private parameterless constructor; Create always
    ''' passes real values.
    ''' </summary>
    Private _recordId As Integer = 0
    Private _name As String = ""

    Private Sub New()
    End Sub
    ''' <summary>
    ''' Private, so instances come only from Create, which rejects blank names and loads the values
    ''' before returning.
    ''' </summary>
    Private Sub New(ByVal thisRecordId As Integer, ByVal picklistName As String)
        RecordId = thisRecordId
        Name = picklistName
    End Sub


    ''' <summary>
    ''' Returns the live dictionary, not a copy, so any changes a caller makes survive until the
    ''' next Refresh clears it.
    ''' </summary>
    Public ReadOnly Property ById() As PicklistValuesById
        Get
            Return _byId
        End Get
    End Property

    Public Property RecordId() As Integer
        Get
            Return _recordId
        End Get
        Private Set(ByVal value As Integer)
            _recordId = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Private Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' A name of "  Shifts " is stored as "Shifts", while an all-blank name returns Nothing. A
    ''' Nothing name throws NullReferenceException at Trim. If loading fails, the returned picklist
    ''' is simply empty.
    ''' </summary>
    Public Shared Function Create(ByVal recordId As Integer, ByVal picklistName As String) As Picklist
        Dim trimmedName As String = picklistName.Trim
        If trimmedName.Length = 0 Then
            Return Nothing
        Else
            Dim p As New Picklist(recordId, trimmedName)
            p.Refresh()
            Return p
        End If
    End Function

    ''' <summary>
    ''' For RecordId 7 the query is SELECT * FROM [ME2PicklistValue] WHERE [ListRecordId] = 7 ORDER
    ''' BY [Value]. Any exception is shown in a message box and leaves the list empty instead of
    ''' propagating to the caller.
    ''' </summary>
    Public Sub Refresh()
        Me.Clear()
        Me.ById.Clear()
        Try
            Using conn As New OleDb.OleDbConnection(GlobalData.MyRoot.Configuration.DbConfig.ConnectionString(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
                Try
                    ' Column names in the SQL come from ColumnEnum member names, so those names
                    ' must match the table's columns exactly.
                    Dim sql As String = String.Format("SELECT * FROM [{0}] WHERE [{1}] = {2} ORDER BY [{3}]", _
                                                      Me.TableName, _
                                                      Picklist.ColumnEnum.ListRecordId.ToString, _
                                                      Me.RecordId, _
                                                      Picklist.ColumnEnum.Value.ToString)

                    Using da As New OleDb.OleDbDataAdapter(sql, conn)
                        Using ds As New DataSet
                            Try
                                da.Fill(ds)
                                ' The locals reset for every row, so a missing or null column
                                ' keeps 0 or "", and IsValid then rejects the row.
                                For Each row As DataRow In ds.Tables(0).Rows
                                    Dim rid As Integer = 0
                                    Dim lrid As Integer = 0
                                    Dim v As String = ""
                                    For Each col As DataColumn In ds.Tables(0).Columns
                                        ' Columns are matched to enum members by name, ignoring
                                        ' case, and columns with no matching member are ignored.
                                        For Each e As Picklist.ColumnEnum In [Enum].GetValues(GetType(Picklist.ColumnEnum))
                                            If e.ToString.Equals(col.ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                                                Dim objValue As Object = row(col)
                                                ' Null cells are skipped, so the row keeps the
                                                ' default for that field.
                                                If Not objValue.Equals(DBNull.Value) Then
                                                    Select Case e
                                                        Case Picklist.ColumnEnum.RecordId
                                                            ' A value that cannot convert to Integer throws
                                                            ' here, which sends the whole load to the catch
                                                            ' below.
                                                            rid = CType(objValue, Integer)
                                                        Case Picklist.ColumnEnum.ListRecordId
                                                            lrid = CType(objValue, Integer)
                                                        Case Picklist.ColumnEnum.Value
                                                            v = objValue.ToString
                                                    End Select
                                                End If
                                            End If
                                        Next
                                    Next
                                    Dim pv As New PicklistValue(rid, lrid, v)
                                    ' Rows with a non-positive id, a non-positive list id or a
                                    ' blank value are dropped silently.
                                    If pv.IsValid Then
                                        Me.Add(pv)
                                        ' A duplicate RecordId makes Dictionary.Add throw
                                        ' ArgumentException. The catch below then empties both
                                        ' collections and drops every row, not just the duplicate.
                                        Me.ById.Add(pv.RecordId, pv)
                                    End If
                                Next
                            Catch ex As Exception
                                ' Shows the full exception text, including the stack trace, then
                                ' empties both collections so no partial load remains.
                                MessageBox.Show(ex.ToString)
                                Me.Clear()
                                Me.ById.Clear()
                            End Try
                        End Using
                    End Using
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Me.Clear()
                End Try
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Me.Clear()
        End Try
    End Sub

    Public ReadOnly Property TableName() As String
        Get
            Return _tableName
        End Get
    End Property
    ''' <summary>
    ''' Picklist values come from this fixed table; the picklist headers themselves come from the
    ''' table named in Picklists.
    ''' </summary>
    Private Const _tableName As String = "ME2PicklistValue"
    ''' <summary>
    ''' Member names double as column names in both the SQL and the row mapping, so renaming a
    ''' member changes which column is read.
    ''' </summary>
    Private Enum ColumnEnum
        RecordId
        ListRecordId
        Value
    End Enum
End Class

''' <summary>
''' Never holds picklists itself in the code shown. Its members only tell Membership code which
''' table and fields to use and how to turn a row into a Picklist.
''' </summary>
Public Class Picklists
    Inherits List(Of Picklist)
    Implements Membership.Containers

    Private Const _tableName As String = "ME2Picklist"
    Private Enum ColumnEnum
        RecordId
        Name
    End Enum

    Private Sub New()
    End Sub

    Public Shared Function Create() As Picklists
        Return New Picklists
    End Function

    Public ReadOnly Property RecordIdFieldName() As String
        Get
            Return Picklists.ColumnEnum.RecordId.ToString
        End Get
    End Property

    ''' <summary>
    ''' A fixed string, unlike IdFieldName, which is taken from the enum and so follows the column
    ''' name "RecordId".
    ''' </summary>
    Public ReadOnly Property ContainerIdFieldName() As String Implements Membership.Containers.ContainerIdFieldName
        Get
            Return "PicklistId"
        End Get
    End Property

    Public ReadOnly Property IdFieldName() As String Implements Membership.Containers.IdFieldName
        Get
            Return Me.RecordIdFieldName
        End Get
    End Property

    ''' <summary>
    ''' Accepts Picklist instances, including subclasses, and rejects Nothing and every other type.
    ''' </summary>
    Public Function IsValidContainer(ByVal container As Object) As Boolean Implements Membership.Containers.IsValidContainer
        If container Is Nothing Then
            Return False
        End If
        If TypeOf container Is Picklist Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Matches columns by Caption, not ColumnName as Refresh does. A DataColumn's Caption defaults
    ''' to its ColumnName unless it is set. A missing or blank Name makes Create return Nothing, but
    ''' an Id of 0 still produces a picklist, whose values query then uses ListRecordId = 0.
    ''' </summary>
    Public Function LoadFromDataRow(ByVal dr As System.Data.DataRow, ByVal dcs As System.Data.DataColumnCollection) As Membership.Container Implements Membership.Containers.LoadFromDataRow
        If (dr Is Nothing) Then Return Nothing
        If (dcs Is Nothing) Then Return Nothing

        Dim Id As Integer = 0
        Dim Name As String = ""
        For Each dc As System.Data.DataColumn In dcs
            For Each idx As ColumnEnum In System.Enum.GetValues(GetType(ColumnEnum))
                If (idx.ToString.Equals(dc.Caption, System.StringComparison.InvariantCultureIgnoreCase)) Then
                    Dim objValue As Object = dr(dc)
                    If Not IsDBNull(objValue) Then
                        Select Case idx
                            Case ColumnEnum.RecordId
                                ' The IsNumeric check leaves Id at 0 for text such as "abc"
                                ' instead of throwing.
                                If (IsNumeric(objValue)) Then Id = CType(objValue, Integer)
                            Case ColumnEnum.Name
                                Name = objValue.ToString.Trim
                            Case Else
                        End Select
                    End If
                End If
            Next
        Next
        Return Picklist.Create(Id, Name)
    End Function

    Public ReadOnly Property TableName() As String Implements Membership.Containers.TableName
        Get
            Return _tableName
        End Get
    End Property
End Class

''' <summary>
''' A single picklist entry, with private setters so its values are fixed once constructed.
''' </summary>
Public Class PicklistValue

    Private Sub New()
    End Sub
    Public Sub New(ByVal recordId As Integer, ByVal listRecordId As Integer, ByVal value As String)
        Me.RecordId = recordId
        Me.ListRecordId = listRecordId
        Me.Value = value
    End Sub

    ''' <summary>
    ''' For example, (5, 7, "Red") is valid, while (5, 0, "Red") and (5, 7, "  ") are not.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            If RecordId <= 0 Then Return False
            If ListRecordId <= 0 Then Return False
            ' A Value of Nothing would throw here, but Refresh always passes a string.
            If Value.Trim.Length = 0 Then Return False
            Return True
        End Get
    End Property

    Private _recordId As Integer = 0
    Public Property RecordId() As Integer
        Get
            Return Me._recordId
        End Get
        Private Set(ByVal value As Integer)
            Me._recordId = value
        End Set
    End Property

    Private _listRecordId As Integer = 0
    Public Property ListRecordId() As Integer
        Get
            Return Me._listRecordId
        End Get
        Private Set(ByVal value As Integer)
            Me._listRecordId = value
        End Set
    End Property

    Private _value As String = ""
    Public Property Value() As String
        Get
            Return Me._value
        End Get
        Private Set(ByVal value As String)
            Me._value = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the bare value text, so anything that displays a PicklistValue through ToString
    ''' shows just that text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Value
    End Function
End Class
End Namespace
