''' <summary>
''' The root of the library's shared data (Utility.MyData). Each part is built on first use and
''' then kept; the parts read their tables through Utility.DbConfig when they load.
''' </summary>
Public Class SfData

    Private m_MachineEventHandler As MEvHandler = Nothing
    Public ReadOnly Property MachineEventHandler() As MEvHandler
        Get
            If m_MachineEventHandler Is Nothing Then
                m_MachineEventHandler = New MEvHandler
            End If
            Return m_MachineEventHandler
        End Get
    End Property

    Private m_MachineTools As MachineTools = Nothing
    Public ReadOnly Property MachineTools() As MachineTools
        Get
            If m_MachineTools Is Nothing Then
                m_MachineTools = MachineTools.Create()
            End If
            Return m_MachineTools
        End Get
    End Property

    Private m_Configuration As ZenvoRio.Configuration = Nothing
    Public ReadOnly Property Configuration() As ZenvoRio.Configuration
        Get
            If m_Configuration Is Nothing Then
                m_Configuration = ZenvoRio.Configuration.Create()
            End If
            Return m_Configuration
        End Get
    End Property

End Class
