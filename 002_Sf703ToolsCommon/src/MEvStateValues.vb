Imports System.Data.OleDb

''' <summary>
''' The values of one state list, read from ME2StateValue in ValueNumber order.
''' </summary>
Public Class MEvStateValues
  Inherits MEvValueCollection

#Region " Column Constants "
  ''' <summary>
  ''' Refresh puts this table name, like the two field names below, through SQLDelimit to build its
  ''' query.
  ''' </summary>
  Private Const m_mesvscTableName As String = "ME2StateValue"
  Private Const m_mesvscListRecordIdField As String = "ListRecordId"
  ''' <summary>
  ''' This name serves as both the ORDER BY column and a case in the field loop, so changing it
  ''' changes both the sorting and which column fills the value number.
  ''' </summary>
  Private Const m_mesvscValueNumberField As String = "ValueNumber"
#End Region

  ''' <summary>
  ''' The parent's RecordId is the only filter in Refresh, so the parent must be set before Refresh
  ''' runs.
  ''' </summary>
  Private m_Parent As MEvStateList = Nothing

  Public Sub New(ByVal oParent As MEvStateList)
    m_Parent = oParent
  End Sub

  ''' <summary>
  ''' Reloads the values on every call. Columns are matched by name; a DBNull field keeps its
  ''' default.
  ''' </summary>
  Public Sub Refresh()
    ' The collection is cleared before the connection opens, so an exception from the open or the
    ' query leaves it empty or holding only the rows read so far.
    Me.Clear()
    Using cn As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
      cn.Open()
      Dim cmd As OleDbCommand = cn.CreateCommand
      cmd.CommandText = "SELECT * FROM " & SQLDelimit(m_mesvscTableName) & _
          " WHERE " & SQLDelimit(m_mesvscListRecordIdField) & " = ?" & _
          " ORDER BY " & SQLDelimit(m_mesvscValueNumberField)
      ' OleDb binds parameters by position, not by name, so this value fills the single
      ' placeholder in the WHERE clause.
      cmd.Parameters.AddWithValue("?", m_Parent.RecordId)
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        Do While rdr.Read
          ' These defaults are reset for each row, so a DBNull or absent column gives 0, an empty
          ' text, False or Text rather than the previous row's value.
          Dim iRecordId As Integer = 0
          Dim iNumber As Integer = 0
          Dim strLabel As String = ""
          Dim strDescription As String = ""
          Dim blnHasData As Boolean = False
          Dim enmDataTypeId As MEvConstants.EMEvValueDataTypeId = MEvConstants.EMEvValueDataTypeId.Text
          Dim strDataDescription As String = ""
          Dim blnIsFixed As Boolean = False
          Dim blnIsForced As Boolean = False
          ' The same columns, in the same roles, as ZalvaNix's StateValue.LoadFromDataRow.
          For iFieldIndex As Integer = 0 To rdr.FieldCount - 1
            If Not rdr.IsDBNull(iFieldIndex) Then
              ' Columns not named in a case are read but ignored.
              Select Case rdr.GetName(iFieldIndex)
                Case "RecordId" : iRecordId = rdr(iFieldIndex)
                Case m_mesvscValueNumberField : iNumber = rdr(iFieldIndex)
                Case "ValueLabel" : strLabel = rdr(iFieldIndex)
                ' Column names map onto differently named arguments: ButtonLabel feeds the
                ' description, OkToModify feeds HasData, OkToRemove feeds IsFixed and
                ' ButtonIsActive feeds IsForced.
                Case "ButtonLabel" : strDescription = rdr(iFieldIndex)
                Case "OkToModify" : blnHasData = rdr(iFieldIndex)
                ' The stored number is converted to the enum without a range check.
                Case "ValueTypeId" : enmDataTypeId = CInt(rdr(iFieldIndex))
                Case "ValueUnit" : strDataDescription = rdr(iFieldIndex)
                Case "OkToRemove" : blnIsFixed = rdr(iFieldIndex)
                Case "ButtonIsActive" : blnIsForced = rdr(iFieldIndex)
              End Select
            End If
          Next iFieldIndex
          Me.Add(New MEvStateValue(Me, iRecordId, iNumber, strLabel, strDescription, blnHasData, enmDataTypeId, strDataDescription, blnIsFixed, blnIsForced))
        Loop
      End Using
    End Using
  End Sub
End Class
