''' <summary>
''' Loads every row of the ME2StateList table into MEvStateList objects and keeps them both in list
''' order and in a dictionary keyed by RecordId. Refresh does the loading and runs at most once per
''' instance. ItemByRecordId, and through it ContainerById, calls Refresh before each lookup, so the
''' first lookup triggers the query. After that, Refresh does nothing, so later changes to the table
''' are not seen by the same instance.
''' </summary>
Public Class MEvStateLists
  Inherits System.Collections.Generic.List(Of MEvStateList)
  Implements IMemberContainers

#Region " Column Constants "
  Private Const m_meslscTableName As String = "ME2StateList"
  Private Const m_meslscRecordIdField As String = "RecordId"
  Private Const m_meslscNameField As String = "Name"
  Private Const m_meslscNumberField As String = "Number"
  Private Const m_meslscOkToModifyField As String = "OkToModify"
  Private Const m_meslscOkToRemoveField As String = "OkToRemove"
#End Region

#Region "IMemberContainers"
  Public Function ContainerById(ByVal intId As Integer) As IMemberContainer Implements IMemberContainers.ContainerById
    Return ItemByRecordId(intId)
  End Function
  ''' <summary>
  ''' Differs from IdField: this gives "StateListId", while IdField gives this table's own
  ''' "RecordId" column.
  ''' </summary>
  Public ReadOnly Property ContainerIdField As String Implements IMemberContainers.ContainerIdField
    Get
      Return "StateListId"
    End Get
  End Property

  ReadOnly Property IdField As String Implements IMemberContainers.IdField
    Get
      Return Me.RecordIdField
    End Get
  End Property
  Public Function IsMemberContainer(ByVal obj As Object) As Boolean Implements IMemberContainers.IsMemberContainer
    If obj Is Nothing Then
      Return False
    Else
      Return GetType(MEvStateList).Equals(obj.GetType)
    End If
  End Function

  Public ReadOnly Property TableName As String Implements IMemberContainers.TableName
    Get
      Return m_meslscTableName
    End Get
  End Property
  Public ReadOnly Property TypeName As String Implements IMemberContainers.TypeName
    Get
      Return "Machine Event State List"
    End Get
  End Property
  Public ReadOnly Property TypeNamePlural As String Implements IMemberContainers.TypeNamePlural
    Get
      Return "Machine Event State Lists"
    End Get
  End Property
#End Region

  Public ReadOnly Property RecordIdField As String
    Get
      Return m_meslscRecordIdField
    End Get
  End Property

#Region " Private data "
  Private m_DictionaryRecordId As New Dictionary(Of Integer, MEvStateList)

  Private IsRefreshed As Boolean = False
#End Region

  Public Sub Refresh()
    If IsRefreshed Then
      'Nothing to refresh
    Else
      ' The flag is set before the query runs, so a load that throws is not retried by later
      ' calls.
      IsRefreshed = True
      Me.Clear()
      m_DictionaryRecordId.Clear()
      Using cn As New OleDb.OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
        cn.Open()
        With cn.CreateCommand
          .CommandText = "SELECT * FROM " & SQLDelimit(Me.TableName)
          Using rdr As OleDb.OleDbDataReader = .ExecuteReader
            Do While (rdr.Read)
              Dim iRecordId As Integer = 0
              Dim strName As String = ""
              Dim iNumber As Integer = 0
              Dim blnOkToModify As Boolean = False
              Dim blnOkToRemove As Boolean = False

              ' Columns are matched by name, so their order does not matter and unknown columns
              ' are ignored. A null leaves the default, except for RecordId, which is read without
              ' a null check.
              For iFieldIndex As Integer = 0 To rdr.FieldCount - 1
                Dim isDBNull As Boolean = rdr.IsDBNull(iFieldIndex)
                Select Case rdr.GetName(iFieldIndex)
                  Case m_meslscRecordIdField
                    iRecordId = rdr(iFieldIndex)
                  Case m_meslscNameField
                    If Not isDBNull Then strName = rdr(iFieldIndex)
                  Case m_meslscNumberField
                    If Not isDBNull Then iNumber = rdr(iFieldIndex)
                  Case m_meslscOkToModifyField
                    If Not isDBNull Then blnOkToModify = rdr(iFieldIndex)
                  Case m_meslscOkToRemoveField
                    If Not isDBNull Then blnOkToRemove = rdr(iFieldIndex)
                End Select
              Next iFieldIndex
              Dim c As New MEvStateList(Me, iRecordId, iNumber, strName, blnOkToModify, blnOkToRemove)
              If Not c Is Nothing Then
                Me.Add(c)
                ' A duplicate RecordId makes this Add throw after the list itself has already
                ' taken the item.
                m_DictionaryRecordId.Add(c.RecordId, c)
              End If
            Loop
          End Using
        End With
      End Using
    End If
  End Sub
  ''' <summary>
  ''' Returns Nothing when no list has the id, because the dictionary's missing-key exception is
  ''' swallowed.
  ''' </summary>
  Private Function ItemByRecordId(ByVal intRecordId As Integer) As MEvStateList
    Me.Refresh()
    Try
      Return m_DictionaryRecordId.Item(intRecordId)
    Catch ex As Exception
      'probably key not found
    End Try
    Return Nothing
  End Function
End Class
