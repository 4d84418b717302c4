' A StateValue is one ME2StateValue row turned into a ValueBase whose ValueTypeId is State.
' StateValues holds the values belonging to one StateList. Its Refresh queries the rows whose
' ListRecordId equals the owner's RecordId, ordered by ValueNumber, and passes each row to
' StateValue.LoadFromDataRow. Every accepted value is kept both in list order and in a dictionary
' keyed by RecordId. ItemById reruns Refresh and then reads the dictionary. StateValues also
' answers the Members interface with its table, id and member id field names.
Imports System.Windows
Imports ZalvaNix.Membership

Namespace MachineEvent
Public Class StateValue
    Inherits ValueBase

    Private Sub New(ByVal recordId As Int32, ByVal listRecordId As Int32, ByVal sortPosition As Integer, ByVal description As String, ByVal rrcLabel As String, ByVal isDefault As Boolean, ByVal hasData As Boolean, ByVal dataTypeId As ValueDataTypeIdEnum, ByVal dataDescription As String, ByVal isFixed As Boolean)
        MyBase.New(recordId, listRecordId, sortPosition, description, rrcLabel, isDefault, hasData, dataTypeId, dataDescription, isFixed)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the record id, the list id or the sort position is 0, or when the label
    ''' is blank after trimming. For example, a row with DBNull in ValueNumber keeps sortPosition at
    ''' 0 and is dropped. rrcLabel must not be Nothing, since Trim is called on it.
    ''' </summary>
    Public Shared Function Create(ByVal recordId As Integer, ByVal listRecordId As Integer, ByVal sortPosition As Integer, ByVal description As String, ByVal rrcLabel As String, ByVal isDefault As Boolean, ByVal hasData As Boolean, ByVal dataTypeId As ValueDataTypeIdEnum, ByVal dataDescription As String, ByVal isFixed As Boolean) As StateValue
        If recordId = 0 Then Return Nothing
        If listRecordId = 0 Then Return Nothing
        If rrcLabel.Trim.Length = 0 Then Return Nothing
        If sortPosition = 0 Then Return Nothing

        Return New StateValue(recordId, listRecordId, sortPosition, description, rrcLabel, isDefault, hasData, dataTypeId, dataDescription, isFixed)
    End Function

    ''' <summary>
    ''' Shadows the base member of the same name, so a call through StateValue returns a StateValue.
    ''' It returns Nothing when an argument is Nothing or Create rejects the values.
    ''' </summary>
    Public Shared Shadows Function LoadFromDataRow(ByVal dr As DataRow, ByVal dcs As DataColumnCollection) As StateValue
        If dr Is Nothing Then Return Nothing
        If dcs Is Nothing Then Return Nothing

        Dim recordId As Integer = 0
        Dim listRecordId As Integer = 0
        Dim sortPosition As Integer = 0
        Dim description As String = ""
        Dim rrcLabel As String = ""
        Dim isDefault As Boolean = False
        Dim hasData As Boolean = False
        ' TextValue is kept when the row has no ValueTypeId column or that column holds DBNull.
        Dim dataTypeId As ValueDataTypeIdEnum = ValueDataTypeIdEnum.TextValue
        Dim dataDescription As String = ""
        Dim isFixed As Boolean = False

        ' state values do not currently have a DataTypeName in ME2StateValue.
        ' If/when this changes, dataTypeId should be derived from dataTypeName (or use an enum for state dataTypeId in ME2StateValue)
        For Each dc As DataColumn In dcs
            ' Captions are matched against ColumnEnum member names ignoring case. Several columns
            ' feed differently named fields: ButtonLabel sets description, ValueLabel sets
            ' rrcLabel, ButtonIsActive sets isDefault, OkToModify sets hasData and OkToRemove sets
            ' isFixed.
            For Each vc As ColumnEnum In [Enum].GetValues(GetType(ColumnEnum))
                If vc.ToString.Equals(dc.Caption, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim dataValue As Object = dr(dc)
                    If Not IsDBNull(dataValue) Then
                        Select Case vc
                            Case ColumnEnum.RecordId : If IsNumeric(dataValue) Then recordId = CInt(dataValue)
                            Case ColumnEnum.ListRecordId : If IsNumeric(dataValue) Then listRecordId = CInt(dataValue)
                            ' ValueNumber becomes the sort position, the same column Refresh
                            ' orders by.
                            Case ColumnEnum.ValueNumber : If IsNumeric(dataValue) Then sortPosition = CInt(dataValue)
                            Case ColumnEnum.ButtonLabel : description = dataValue.ToString
                            Case ColumnEnum.ValueLabel : rrcLabel = dataValue.ToString
                            Case ColumnEnum.ButtonIsActive : isDefault = CBool(dataValue)
                            Case ColumnEnum.OkToModify : hasData = CBool(dataValue)
                            ' No IsNumeric guard here, so non-numeric data throws. An integer with
                            ' no matching enum member is still cast without error.
                            Case ColumnEnum.ValueTypeId : dataTypeId = CType(CInt(dataValue), ValueDataTypeIdEnum)
                            Case ColumnEnum.ValueUnit : dataDescription = dataValue.ToString
                            Case ColumnEnum.OkToRemove : isFixed = CBool(dataValue)
                        End Select
                    End If
                End If
            Next
        Next

        Return Create(recordId, listRecordId, sortPosition, description, rrcLabel, isDefault, hasData, dataTypeId, dataDescription, isFixed)
    End Function

    Public Overrides ReadOnly Property ValueTypeId() As ValueTypeIdEnum
        Get
            Return ValueTypeIdEnum.State
        End Get
    End Property
End Class

' aggregator
Public Class StateValues
    Inherits List(Of StateValue)
    Implements Members

    ''' <summary>
    ''' Set only through the private setter in the constructor; when it is Nothing, Refresh loads no
    ''' rows.
    ''' </summary>
    Private _owner As StateList = Nothing
    Private _tableName As String = "ME2StateValue"
    ''' <summary>
    ''' Indexes the list's values by RecordId for ItemById; Refresh clears it together with the
    ''' list.
    ''' </summary>
    Private _dictionary As New Dictionary(Of Int32, StateValue)

    Private Sub New()
    End Sub

    Private Sub New(ByVal owner As StateList)
        Me.Owner = owner
    End Sub

    Public Shared Function Create(ByVal owner As StateList) As StateValues
        Return New StateValues(owner)
    End Function

    Public Property Owner() As StateList
        Get
            Return _owner
        End Get
        Private Set(ByVal value As StateList)
            _owner = value
        End Set
    End Property

    ReadOnly Property TableName() As String
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Both stores are emptied first. With no owner the collection ends up empty, and after a
    ''' failed query it holds only the rows read before the failure.
    ''' </summary>
    Public Sub Refresh()
        Clear()
        _dictionary.Clear()

        If Owner Is Nothing Then
        Else
            ' The connection string is read outside both Try blocks, so a failure there reaches
            ' the caller. The adapter's Fill opens and closes this connection itself.
            Using cnx As New OleDb.OleDbConnection(GlobalData.MyRoot.Configuration.DbConfig.ConnectionString(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
                Try

                    Dim selectStringFormat As String = "SELECT * FROM [{0}] WHERE [{1}] = {2} ORDER BY {3}"
                    ' With an owner RecordId of 42 this gives SELECT * FROM [ME2StateValue] WHERE
                    ' [ListRecordId] = 42 ORDER BY ValueNumber, since enum members format as their
                    ' names.
                    Dim selectString As String = String.Format(selectStringFormat, TableName, ValueBase.ColumnEnum.ListRecordId, Owner.RecordId, ValueBase.ColumnEnum.ValueNumber)

                    Using da As New OleDb.OleDbDataAdapter(selectString, cnx)
                        Using ds As New DataSet
                            Try
                                da.Fill(ds)
                                ' When the fill produced no table, Exit Try skips the row loop
                                ' without raising an error.
                                If ds.Tables.Count = 0 Then Exit Try
                                With ds.Tables(0)
                                    For Each dr As DataRow In .Rows
                                        Dim value As StateValue = StateValue.LoadFromDataRow(dr, .Columns)
                                        If Not value Is Nothing Then
                                            Add(value)
                                            ' A duplicate RecordId makes Dictionary.Add throw
                                            ' after the value is already in the list. The inner
                                            ' Catch shows the error, and the remaining rows are
                                            ' not loaded.
                                            _dictionary.Add(value.RecordId, value)
                                        End If
                                    Next
                                End With

                            Catch ex As Exception
                                MessageBox.Show(ex.ToString)
                            End Try
                        End Using
                    End Using
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Each call reloads every value of the owner from the database before looking up itemId. An id
    ''' missing from the dictionary raises KeyNotFoundException, which is caught, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function ItemById(ByVal itemId As Int32) As StateValue
        Dim item As StateValue = Nothing
        Refresh()
        Try
            item = _dictionary.Item(itemId)
        Catch ex As Exception
            item = Nothing
        End Try
        Return item
    End Function

    Public ReadOnly Property IdFieldName() As String Implements Members.IdFieldName
        Get
            Return ValueBase.ColumnEnum.RecordId.ToString
        End Get
    End Property

    Public Function IsValidMember(ByVal member As Object) As Boolean Implements Members.IsValidMember
        If member Is Nothing Then Return False
        If TypeOf member Is StateValue Then Return True
        Return False
    End Function

    Public ReadOnly Property MemberIdFieldName() As String Implements Members.MemberIdFieldName
        Get
            ' A fixed name, unlike IdFieldName, which comes from ValueBase.ColumnEnum.
            Return "StateValueId"
        End Get
    End Property

    ''' <summary>
    ''' This explicit Members implementation forwards to the public TableName, so both read the same
    ''' field.
    ''' </summary>
    Private ReadOnly Property IMembers_TableName() As String Implements Members.TableName
        Get
            Return TableName
        End Get
    End Property
End Class

End Namespace
