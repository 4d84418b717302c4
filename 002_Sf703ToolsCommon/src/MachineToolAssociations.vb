''' <summary>
''' Loads machine tool rows from the Connections table of the primary database into both the
''' inherited list and a key-to-tool dictionary, then answers lookups by key, by a MachineToolBase
''' reference, by a list of keys and by id. Every lookup goes through a lazy first Refresh guarded
''' by IsInitialized. That flag is set only after the whole read finishes, so a failed load is tried
''' again on the next lookup. Refresh clears the list and the dictionary together, so the two always
''' hold the same rows. MachineToolsBase is the plain list of MachineToolBase that this class
''' extends.
''' </summary>
Public Class MachineTools
    Inherits MachineToolsBase

#Region "Connections Table Parameters"
    Private Const m_cnctscTable As String = "Connections"
    Private Const m_cnctscIdField As String = "ID"
    Private Const m_cnctscConnectionNameField As String = "Name"
    Private Const m_cnctscCCLModeField As String = "CCLMode"

#End Region 'Connections Table Parameters
    Private m_Dictionary As New Generic.Dictionary(Of String, MachineTool)

    Private IsInitialized As Boolean = False

    Public Function ItemByKey(ByVal strKey As String) As MachineTool
        Try
            If Not Me.IsInitialized Then
                Me.Refresh()
            End If
            Dim oResult As MachineTool = Nothing
            ' TryGetValue throws on a Nothing key; the Catch turns that, and any failure inside
            ' Refresh, into a Nothing result.
            If Me.m_Dictionary.TryGetValue(strKey, oResult) Then
                Return oResult
            Else
                ItemByKey = Nothing
            End If
        Catch ex As Exception
            ItemByKey = Nothing
        End Try
    End Function

    Public Function ItemByReference(ByVal mtb As MachineToolBase) As MachineTool
        If mtb Is Nothing Then
            Return (Nothing)
        Else
            Return ItemByKey(mtb.Key)
        End If
    End Function

    Public Function GetSelection(ByVal keyList As Generic.List(Of String)) As Generic.List(Of MachineTool)
        Dim results As New Generic.List(Of MachineTool)
        For Each strKey As String In keyList
            ' Unknown keys are skipped, so the result can be shorter than keyList while keeping
            ' its order.
            Dim mctlFound As MachineTool = ItemByKey(strKey)
            If Not mctlFound Is Nothing Then
                results.Add(mctlFound)
            End If
        Next
        Return results
    End Function

    Public Sub Refresh()
        Me.Clear()
        Me.m_Dictionary.Clear()
        Dim strSql As String

        Using oConnection As New Data.OleDb.OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
            oConnection.Open()
            strSql = "SELECT * FROM " & SQLDelimit(Me.TableName)

            Dim cmd As Data.OleDb.OleDbCommand = oConnection.CreateCommand
            cmd.CommandText = strSql
            Using odr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                While odr.Read()
                    Dim intId As Integer = CInt(odr(m_cnctscIdField))
                    Dim strName As String = CStr(odr(m_cnctscConnectionNameField))
                    Dim blnCCLMode As Boolean = CBool(odr(m_cnctscCCLModeField))
                    Dim mctl As New MachineTool(intId, strName, blnCCLMode)
                    Me.Add(mctl)
                    ' Dictionary.Add throws on a repeated Key, leaving Refresh with the rows read
                    ' so far and IsInitialized still False.
                    Me.m_Dictionary.Add(mctl.Key, mctl)
                End While
            End Using
        End Using
        Me.IsInitialized = True
    End Sub


    Public ReadOnly Property TableName() As String
        Get
            Return m_cnctscTable
        End Get
    End Property

    Public Shared Function Create() As MachineTools
        Return New MachineTools
    End Function

    ''' <summary>
    ''' Loads the table on first use, like ItemByKey. An unknown id returns Nothing.
    ''' </summary>
    Public Function ItemById(ByVal intId As Integer) As MachineTool
        If Not Me.IsInitialized Then Me.Refresh()
        ' There is no Try here, so a Refresh failure reaches the caller, unlike in ItemByKey.
        Return TryCast(Me.Find(Function(mtb As MachineToolBase) mtb.Id = intId), MachineTool)
    End Function

End Class

Public Class MachineToolsBase
    Inherits Generic.List(Of MachineToolBase)

End Class
