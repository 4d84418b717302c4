Imports System.Data.OleDb
Imports ZalvaNix.Membership

Namespace MachineEvent
''' <summary>
''' One value of a session list; its Role says whether it opens, marks or closes a session.
''' </summary>
Public Class SessionValue
    Inherits ValueBase

    ''' <summary>
    ''' Stored in ME2SessionValue.RoleId.
    ''' </summary>
    Public Enum RoleEnum
        ''' <summary>
        ''' Values 0 to 2 are cast straight from the RoleId column in LoadFromDataRow, so
        ''' renumbering these members changes how stored rows are read.
        ''' </summary>
        Open = 0
        Mark = 1
        Close = 2
    End Enum

    Private _role As RoleEnum = RoleEnum.Open

    Private Sub New(ByVal recordId As Int32, ByVal listRecordId As Int32, ByVal sortPosition As Integer, ByVal description As String, ByVal rrcLabel As String, ByVal isDefault As Boolean, ByVal hasData As Boolean, ByVal dataTypeId As ValueDataTypeIdEnum, ByVal dataDescription As String, ByVal isFixed As Boolean, ByVal role As RoleEnum)
        MyBase.New(recordId, listRecordId, sortPosition, description, rrcLabel, isDefault, hasData, dataTypeId, dataDescription, isFixed)
        _role = role
    End Sub

    Public ReadOnly Property Role() As RoleEnum
        Get
            Return _role
        End Get
    End Property

    ''' <summary>
    ''' Session makes DataValuePicklistSelection fetch the session pick list, and gives Keys such as
    ''' "K:Session:7" for RecordId 7.
    ''' </summary>
    Public Overrides ReadOnly Property ValueTypeId() As ValueTypeIdEnum
        Get
            Return ValueTypeIdEnum.Session
        End Get
    End Property

    ''' <summary>
    ''' Reads the columns StateValue.LoadFromDataRow reads, with the same meaning, plus RoleId. Rows
    ''' that StateValue.Create would reject (a zero id, list id or sort position, or a blank
    ''' label) give Nothing.
    ''' </summary>
    Public Shared Function LoadFromDataRow(ByVal dr As DataRow, ByVal dcs As DataColumnCollection) As SessionValue
        ' These defaults stay in place for absent or DBNull columns. Zero ids and an empty label
        ' then fail the check before the constructor, and a missing RoleId gives Open.
        Dim recordId As Integer = 0
        Dim listRecordId As Integer = 0
        Dim sortPosition As Integer = 0
        Dim description As String = ""
        Dim rrcLabel As String = ""
        Dim isDefault As Boolean = False
        Dim hasData As Boolean = False
        Dim dataTypeId As ValueDataTypeIdEnum = ValueDataTypeIdEnum.TextValue
        Dim dataDescription As String = ""
        Dim isFixed As Boolean = False
        Dim role As RoleEnum = RoleEnum.Open

        ' Every column is tried against every ColumnEnum name by Caption, ignoring case, so
        ' "recordid" matches RecordId. A column matching no name is skipped.
        For Each dc As DataColumn In dcs
            For Each vc As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                ' A DBNull cell is skipped, so the default set above is kept.
                If vc.ToString.Equals(dc.Caption, StringComparison.InvariantCultureIgnoreCase) AndAlso Not IsDBNull(dr(dc)) Then
                    Dim dataValue As Object = dr(dc)
                    Select Case vc
                        Case ColumnEnum.RecordId : recordId = CInt(dataValue)
                        Case ColumnEnum.ListRecordId : listRecordId = CInt(dataValue)
                        ' ValueNumber becomes SortPosition and is also the ORDER BY column in
                        ' Refresh.
                        Case ColumnEnum.ValueNumber : sortPosition = CInt(dataValue)
                        ' ButtonLabel fills Description, which ToString shows. ValueLabel fills
                        ' the command label that the check below requires.
                        Case ColumnEnum.ButtonLabel : description = dataValue.ToString
                        Case ColumnEnum.ValueLabel : rrcLabel = dataValue.ToString
                        ' The column names differ from what they fill: ButtonIsActive sets
                        ' IsDefault, OkToModify sets HasData and OkToRemove sets isFixed.
                        Case ColumnEnum.ButtonIsActive : isDefault = CBool(dataValue)
                        Case ColumnEnum.OkToModify : hasData = CBool(dataValue)
                        ' CType does not check the range, so an undefined number such as 5 is
                        ' kept, and DataTypeIdToString reports it through the unknown-value text.
                        Case ColumnEnum.ValueTypeId : dataTypeId = CType(CInt(dataValue), ValueDataTypeIdEnum)
                        Case ColumnEnum.ValueUnit : dataDescription = dataValue.ToString
                        Case ColumnEnum.OkToRemove : isFixed = CBool(dataValue)
                        Case ColumnEnum.RoleId : role = CType(CInt(dataValue), RoleEnum)
                    End Select
                End If
            Next
        Next

        ' For example, a row with RecordId 5, ListRecordId 2 and ValueNumber 0 gives Nothing, and
        ' so does one whose ValueLabel is only spaces. Negative numbers pass.
        If recordId = 0 OrElse listRecordId = 0 OrElse sortPosition = 0 OrElse rrcLabel.Trim.Length = 0 Then Return Nothing
        Return New SessionValue(recordId, listRecordId, sortPosition, description, rrcLabel, isDefault, hasData, dataTypeId, dataDescription, isFixed, role)
    End Function
End Class

' aggregator
Public Class SessionValues
    Inherits List(Of SessionValue)
    Implements Members

    Private Const _tableName As String = "ME2SessionValue"
    Private _owner As SessionList = Nothing
    ''' <summary>
    ''' Holds the same values as the list, keyed by RecordId. A RecordId that appears twice makes
    ''' Add throw, which ends the load at that row.
    ''' </summary>
    Private _dictionary As New Dictionary(Of Int32, SessionValue)

    ''' <summary>
    ''' An owner of Nothing is accepted, and Refresh then loads nothing.
    ''' </summary>
    Private Sub New(ByVal owner As SessionList)
        _owner = owner
    End Sub

    Public Shared Function Create(ByVal owner As SessionList) As SessionValues
        Return New SessionValues(owner)
    End Function

    ''' <summary>
    ''' Loads the owner list's values in ValueNumber order. With no owner nothing is loaded. A
    ''' failure is shown and leaves the rows read so far. The connection string comes from
    ''' Utility.DbConfig, which Application.Configuration sets to the same configuration.
    ''' </summary>
    Public Sub Refresh()
        ' Both collections are cleared before any early exit or failure, so they never keep rows
        ' from an earlier load.
        Clear()
        _dictionary.Clear()
        If _owner Is Nothing Then Exit Sub
        Try
            Using cnx As New OleDbConnection(Sf703ToolsCommon.Utility.DbConfig(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
                ' This gives "SELECT * FROM [ME2SessionValue] WHERE [ListRecordId] = ? ORDER BY
                ' [ValueNumber]". OleDb binds the ? by position, not by the parameter name.
                Dim selectString As String = String.Format("SELECT * FROM [{0}] WHERE [{1}] = ? ORDER BY [{2}]", _tableName, ValueBase.ColumnEnum.ListRecordId, ValueBase.ColumnEnum.ValueNumber)
                Using da As New OleDbDataAdapter(selectString, cnx)
                    da.SelectCommand.Parameters.AddWithValue("@ListRecordId", _owner.RecordId)
                    Using ds As New DataSet
                        da.Fill(ds)
                        ' Rows that LoadFromDataRow rejects are dropped without notice, so Count
                        ' can be lower than the number of rows read.
                        For Each dr As DataRow In ds.Tables(0).Rows
                            Dim value As SessionValue = SessionValue.LoadFromDataRow(dr, ds.Tables(0).Columns)
                            If value IsNot Nothing Then
                                Add(value)
                                _dictionary.Add(value.RecordId, value)
                            End If
                        Next
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Only a message box is shown, and the caller is not told that the load failed.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads, then returns the value with this record id, or Nothing.
    ''' </summary>
    Public Function ItemById(ByVal itemId As Int32) As SessionValue
        ' Each lookup runs a query and replaces the list's contents. Values held from an earlier
        ' load are different objects, but ValueBase.Equals still matches them by type and
        ' RecordId.
        Refresh()
        Dim item As SessionValue = Nothing
        ' When the id is absent, TryGetValue leaves item as Nothing.
        _dictionary.TryGetValue(itemId, item)
        Return item
    End Function

    Public ReadOnly Property IdFieldName() As String Implements Members.IdFieldName
        Get
            Return ValueBase.ColumnEnum.RecordId.ToString
        End Get
    End Property

    Public Function IsValidMember(ByVal member As Object) As Boolean Implements Members.IsValidMember
        ' Only the type is checked, so a SessionValue that belongs to another list also passes.
        Return TypeOf member Is SessionValue
    End Function

    Public ReadOnly Property MemberIdFieldName() As String Implements Members.MemberIdFieldName
        Get
            Return "SessionValueId"
        End Get
    End Property

    Public ReadOnly Property TableName() As String Implements Members.TableName
        Get
            Return _tableName
        End Get
    End Property
End Class

''' <summary>
''' The session roles in the order the session value tree groups them: Open, Mark, Close.
''' </summary>
Public Class SessionValueRoles
    Inherits List(Of SessionValue.RoleEnum)

    ''' <summary>
    ''' Enum.GetValues returns the members sorted by value, which gives Open, Mark, Close for 0, 1,
    ''' 2.
    ''' </summary>
    Public Sub New()
        For Each role As SessionValue.RoleEnum In [Enum].GetValues(GetType(SessionValue.RoleEnum))
            Add(role)
        Next
    End Sub
End Class

End Namespace
