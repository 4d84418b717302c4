Imports System.Data.OleDb

''' <summary>
''' The remote request commands a machine tool takes: the command texts (Primary table
''' RemoteRequestCommands) and the marks and separators that frame them (table
''' RemoteRequestCommandCommon), both keyed by the Connections ID.
''' </summary>
Public Class RemoteRequestCommands
    Inherits Generic.List(Of RemoteRequestCommand)

    Private m_intConnectionId As Integer = 0
    Private m_CommandCommon As New RemoteRequestCommandCommon

    Friend Sub New(ByVal intConnectionId As Integer)
        m_intConnectionId = intConnectionId
    End Sub

    Public ReadOnly Property CommandCommon As RemoteRequestCommandCommon
        Get
            Return m_CommandCommon
        End Get
    End Property

    ''' <summary>
    ''' An id with no command returns Nothing.
    ''' </summary>
    Public Function ById(ByVal enmCommandId As RemoteRequestCommand.CommandIdEnum) As RemoteRequestCommand
        Return Me.Find(Function(c As RemoteRequestCommand) c.CommandId = enmCommandId)
    End Function

    ''' <summary>
    ''' Reloads the commands and the common marks of this machine.
    ''' </summary>
    Public Sub Refresh()
        Me.Clear()
        m_CommandCommon = New RemoteRequestCommandCommon
        Using oConnection As New OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
            oConnection.Open()
            Dim cmd As OleDbCommand = oConnection.CreateCommand
            cmd.CommandText = "SELECT * FROM [RemoteRequestCommands] WHERE [ConnectionId] = ?"
            cmd.Parameters.AddWithValue("?", m_intConnectionId)
            Using odr As OleDbDataReader = cmd.ExecuteReader()
                While odr.Read()
                    Me.Add(New RemoteRequestCommand(CType(CInt(odr("CommandId")), RemoteRequestCommand.CommandIdEnum), CStr(odr("CommandText"))))
                End While
            End Using
            cmd = oConnection.CreateCommand
            cmd.CommandText = "SELECT * FROM [RemoteRequestCommandCommon] WHERE [ConnectionId] = ?"
            cmd.Parameters.AddWithValue("?", m_intConnectionId)
            Using odr As OleDbDataReader = cmd.ExecuteReader()
                If odr.Read() Then
                    m_CommandCommon = New RemoteRequestCommandCommon(CStr(odr("OpenMark")), CStr(odr("CloseMark")), CStr(odr("ArgumentSeparator")), CStr(odr("ArgumentSeparatorEvent")))
                End If
            End Using
        End Using
    End Sub
End Class

Public Class RemoteRequestCommand
    Public Enum CommandIdEnum
        MachineEvent = 1
        OperatorIdentification = 2
    End Enum

    Private m_enmCommandId As CommandIdEnum
    Private m_strCommandText As String = ""

    Friend Sub New(ByVal enmCommandId As CommandIdEnum, ByVal strCommandText As String)
        m_enmCommandId = enmCommandId
        m_strCommandText = strCommandText
    End Sub

    Public ReadOnly Property CommandId As CommandIdEnum
        Get
            Return m_enmCommandId
        End Get
    End Property

    Public ReadOnly Property CommandText As String
        Get
            Return m_strCommandText
        End Get
    End Property
End Class

''' <summary>
''' The marks that open and close a command and the separators between its arguments.
''' </summary>
Public Class RemoteRequestCommandCommon
    Public ReadOnly OpenMark As String = ""
    Public ReadOnly CloseMark As String = ""
    Public ReadOnly ArgumentSeparator As String = ""
    Public ReadOnly ArgumentSeparatorEvent As String = ""

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal strOpenMark As String, ByVal strCloseMark As String, ByVal strArgumentSeparator As String, ByVal strArgumentSeparatorEvent As String)
        OpenMark = strOpenMark
        CloseMark = strCloseMark
        ArgumentSeparator = strArgumentSeparator
        ArgumentSeparatorEvent = strArgumentSeparatorEvent
    End Sub

    ''' <summary>
    ''' Typed text put into a command: each mark or separator in it becomes a space, so the text
    ''' can neither end an argument nor the command.
    ''' </summary>
    Public Function ReplaceArgumentSeparators(ByVal strText As String) As String
        For Each strMark As String In New String() {OpenMark, CloseMark, ArgumentSeparator, ArgumentSeparatorEvent}
            If strMark.Length > 0 Then strText = strText.Replace(strMark, " ")
        Next
        Return strText
    End Function
End Class
