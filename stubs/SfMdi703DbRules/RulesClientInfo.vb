' Stand-in for SfMdi703DbRules.RulesClientInfo, the maker's rules library (not available): it
' names the client program, whose user profiles are kept apart from other programs'.
Public Class RulesClientInfo
    Private ReadOnly m_strApplicationName As String

    ''' <summary>
    ''' The client is the program that was started (the entry assembly).
    ''' </summary>
    Public Sub New()
        Dim asmEntry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        m_strApplicationName = If(asmEntry Is Nothing, "Client", asmEntry.GetName().Name)
    End Sub

    Friend ReadOnly Property ApplicationName As String
        Get
            Return m_strApplicationName
        End Get
    End Property
End Class
