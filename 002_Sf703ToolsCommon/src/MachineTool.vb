''' <summary>
''' The id of one machine tool (a row of the Connections table). Key is "K:" followed by the id and
''' is the form the chart filter lists machines by.
''' </summary>
Public Class MachineToolBase
    Private m_intId As Integer = 0

    Protected Sub New(ByVal intId As Integer)
        m_intId = intId
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return m_intId
        End Get
    End Property

    Public ReadOnly Property Key As String
        Get
            Return String.Format("K:{0}", m_intId)
        End Get
    End Property
End Class

''' <summary>
''' One machine tool as read from the Connections table.
''' </summary>
Public Class MachineTool
    Inherits MachineToolBase

    Private m_strName As String = ""
    Private m_blnCCLMode As Boolean = False

    Public Sub New(ByVal intId As Integer, ByVal strName As String, ByVal blnCCLMode As Boolean)
        MyBase.New(intId)
        m_strName = strName
        m_blnCCLMode = blnCCLMode
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_strName
        End Get
    End Property

    ''' <summary>
    ''' A connection in CCL mode takes remote request commands from the machine.
    ''' </summary>
    Public ReadOnly Property IsRemoteRequestCommandEnabled As Boolean
        Get
            Return m_blnCCLMode
        End Get
    End Property

    ''' <summary>
    ''' Created on first use; Refresh loads it.
    ''' </summary>
    Public ReadOnly Property RemoteRequestCommands As RemoteRequestCommands
        Get
            If m_RemoteRequestCommands Is Nothing Then m_RemoteRequestCommands = New RemoteRequestCommands(Me.Id)
            Return m_RemoteRequestCommands
        End Get
    End Property
    Private m_RemoteRequestCommands As RemoteRequestCommands = Nothing

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class
