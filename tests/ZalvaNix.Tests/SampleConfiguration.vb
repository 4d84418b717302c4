Imports Sf703ToolsCommon

''' <summary>
''' Test fixture: the connection strings of a sample database folder, as the configuration file
''' would give them to Utility.DbConfig.
''' </summary>
Friend Class SampleConfiguration
    Inherits DbConfiguration

    Private ReadOnly _folder As String

    Public Sub New(ByVal folder As String)
        _folder = folder
    End Sub

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property BaseDbProviderId As EDbProviderId
        Get
            Return EDbProviderId.MicrosoftAccess
        End Get
    End Property

    Default Public Overrides ReadOnly Property ConnectionString(ByVal typeId As EDbTypeId) As String
        Get
            If typeId = EDbTypeId.HistoryDb Then Return SampleDb.HistoryConnectionString(_folder)
            Return SampleDb.PrimaryConnectionString(_folder)
        End Get
    End Property
End Class
