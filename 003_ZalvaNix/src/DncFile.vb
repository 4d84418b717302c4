Imports System.Data.OleDb
Imports ZalvaNix.MachineEvent

''' <summary>
''' One DNC file (a part program), read from table DncFiles (Primary). As an identifier object it
''' writes its id or its name.
''' </summary>
Public Class DncFile
    Implements IdentifierObjectInterface

    Private _id As Integer = 0
    Private _name As String = ""
    Private _version As String = ""

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal version As String)
        _id = id
        _name = name
        _version = version
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' Mode Id writes the number, so id 7 gives "7"; every other mode gives Name.
    ''' </summary>
    Public Overloads Function ToString(ByVal mode As IdentifierObjectInterface.ModeIdEnum) As String Implements IdentifierObjectInterface.ToString
        If mode = IdentifierObjectInterface.ModeIdEnum.Id Then Return Id.ToString
        Return Name
    End Function

    ''' <summary>
    ''' The select window's list box shows each file by this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>
''' The DNC files in name order, loaded by Create; ItemById gives Nothing for an id that is not
''' loaded.
''' </summary>
Public Class DncFiles
    Inherits List(Of DncFile)
    Implements IdentifierHandlerInterface

    Private Const _tableName As String = "DncFiles"
    ''' <summary>
    ''' This dictionary mirrors the list by id; Refresh clears and fills both together, so ItemById
    ''' sees exactly the loaded rows.
    ''' </summary>
    Private _byId As New Dictionary(Of Integer, DncFile)

    ''' <summary>
    ''' Because the constructor is private, instances come only from Create, which always loads the
    ''' rows.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create() As DncFiles
        Dim newDncFiles As New DncFiles
        newDncFiles.Refresh()
        Return newDncFiles
    End Function

    ''' <summary>
    ''' Clears first; a failure is shown and leaves the rows read so far.
    ''' </summary>
    Public Sub Refresh()
        Clear()
        _byId.Clear()
        Try
            Using cnx As New OleDbConnection(Sf703ToolsCommon.Utility.DbConfig(Sf703ToolsCommon.DbConfiguration.EDbTypeId.PrimaryDb))
                cnx.Open()
                Dim cmd As OleDbCommand = cnx.CreateCommand
                ' The Name ordering becomes the order the select window lists the files in.
                cmd.CommandText = String.Format("SELECT * FROM [{0}] ORDER BY [Name]", _tableName)
                Using odr As OleDbDataReader = cmd.ExecuteReader()
                    While odr.Read()
                        ' Name and Version go through ToString, so a DBNull value becomes an empty
                        ' text, whereas CInt on a DBNull ID throws and stops the load.
                        Dim f As New DncFile(CInt(odr("ID")), odr("Name").ToString, odr("Version").ToString)
                        Add(f)
                        ' A repeated ID makes Dictionary.Add throw after the row is already in the
                        ' list, so the list keeps both rows, the dictionary keeps the first, and
                        ' reading stops there.
                        _byId.Add(f.Id, f)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The full exception text is shown, and nothing is rethrown.
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Function ItemById(ByVal id As Integer) As DncFile
        Dim f As DncFile = Nothing
        ' When the id is not found, TryGetValue leaves f as Nothing, which is what the function
        ' then returns.
        _byId.TryGetValue(id, f)
        Return f
    End Function

    Public ReadOnly Property SelectButtonCaption() As String Implements IdentifierHandlerInterface.SelectButtonCaption
        Get
            Return My.Resources.SelectIdentifierButtonCaptionDncFile
        End Get
    End Property

    Public ReadOnly Property SelectButtonTooltip() As String Implements IdentifierHandlerInterface.SelectButtonTooltip
        Get
            Return My.Resources.SelectIdentifierButtonTooltipDncFile
        End Get
    End Property

    Public Function Choose(ByVal mw As MainWindow, ByVal current As IdentifierObjectInterface) As IdentifierObjectInterface Implements IdentifierHandlerInterface.Choose
        ' The button caption doubles as the window title, and this list itself supplies the items
        ' to choose from.
        Return IdentifierSelectWindow.Choose(mw, SelectButtonCaption, Me, current)
    End Function
End Class
