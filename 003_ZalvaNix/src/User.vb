Imports System.Data.OleDb
Imports ZalvaNix.MachineEvent

''' <summary>
''' One user, read from table Users (Primary). As an identifier object it writes its id or its name.
''' </summary>
Public Class User
    Implements IdentifierObjectInterface
    Implements MEvDataRecords.IUser

    ''' <summary>
    ''' The id is what ById and the _byId dictionary in Users use as the key.
    ''' </summary>
    Private _userId As Integer = 0
    Private _userName As String = ""

    Public Sub New(ByVal userId As Integer, ByVal userName As String)
        _userId = userId
        _userName = userName
    End Sub

    Public ReadOnly Property UserId() As Integer Implements MEvDataRecords.IUser.Id
        Get
            Return _userId
        End Get
    End Property

    Public ReadOnly Property UserName() As String Implements MEvDataRecords.IUser.Name
        Get
            Return _userName
        End Get
    End Property

    ''' <summary>
    ''' Id mode gives the numeric id as text and every other mode gives the name, so a user with id
    ''' 7 yields "7" only in Id mode.
    ''' </summary>
    Public Overloads Function ToString(ByVal mode As IdentifierObjectInterface.ModeIdEnum) As String Implements IdentifierObjectInterface.ToString
        If mode = IdentifierObjectInterface.ModeIdEnum.Id Then Return UserId.ToString
        Return UserName
    End Function

    ''' <summary>
    ''' Plain ToString gives the same text as the non-Id mode, so anything that formats a user
    ''' without a mode shows its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return UserName
    End Function
End Class

''' <summary>
''' The users in name order; ById throws KeyNotFoundException for an id that is not loaded.
''' </summary>
Public Class Users
    Inherits List(Of User)
    Implements IdentifierHandlerInterface

    Private Const _tableName As String = "Users"
    Private Const _idFieldName As String = "ID"
    Private Const _nameFieldName As String = "Name"
    ''' <summary>
    ''' Holds the same User objects as the list itself, keyed by id; Refresh fills both together so
    ''' they stay in step.
    ''' </summary>
    Private _byId As New Dictionary(Of Integer, User)

    ''' <summary>
    ''' The constructor is private, so instances come only from Create and start empty until Refresh
    ''' is called.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create() As Users
        Return New Users
    End Function

    ''' <summary>
    ''' Clears first; a failure is shown and leaves the rows read so far.
    ''' </summary>
    Public Sub Refresh()
        ' The list and the dictionary are both emptied before reading, so a second Refresh
        ' replaces the users rather than appending to them.
        Clear()
        _byId.Clear()
        Try
            Using cnx As New OleDbConnection(Sf703ToolsCommon.Utility.DbConfig(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
                cnx.Open()
                Dim cmd As OleDbCommand = cnx.CreateCommand
                ' This builds SELECT * FROM [Users] ORDER BY [Name]; the ORDER BY is what gives
                ' the list its name order.
                cmd.CommandText = String.Format("SELECT * FROM [{0}] ORDER BY [{1}]", _tableName, _nameFieldName)
                Using odr As OleDbDataReader = cmd.ExecuteReader()
                    While odr.Read()
                        ' CInt throws on a DBNull id, which ends the read through the catch below.
                        Dim u As New User(CInt(odr(_idFieldName)), odr(_nameFieldName).ToString)
                        Add(u)
                        ' A repeated id makes Dictionary.Add throw after the list already holds
                        ' that user, so the list keeps one more user than _byId.
                        _byId.Add(u.UserId, u)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The exception is shown and not rethrown, so the caller carries on with whatever
            ' users were read before the failure.
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Function ById(ByVal userId As Integer) As User
        Return _byId(userId)
    End Function

    Public ReadOnly Property SelectButtonCaption() As String Implements IdentifierHandlerInterface.SelectButtonCaption
        Get
            Return My.Resources.SelectIdentifierButtonCaptionUser
        End Get
    End Property

    Public ReadOnly Property SelectButtonTooltip() As String Implements IdentifierHandlerInterface.SelectButtonTooltip
        Get
            Return My.Resources.SelectIdentifierButtonTooltipUser
        End Get
    End Property

    ''' <summary>
    ''' This passes this list and the current identifier to the selection window and returns
    ''' whatever that window returns.
    ''' </summary>
    Public Function Choose(ByVal mw As MainWindow, ByVal current As IdentifierObjectInterface) As IdentifierObjectInterface Implements IdentifierHandlerInterface.Choose
        Return IdentifierSelectWindow.Choose(mw, SelectButtonCaption, Me, current)
    End Function
End Class
