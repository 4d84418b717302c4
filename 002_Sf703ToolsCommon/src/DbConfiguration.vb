''' <summary>
''' Database settings contract. Connection strings are looked up by database role through the
''' default indexer.
''' </summary>
Public MustInherit Class DbConfiguration
    Public Enum EDbTypeId
        PrimaryDb
        HistoryDb
    End Enum

    ''' <summary>
    ''' The member names are written in chart command files (DbProviderId attribute).
    ''' </summary>
    Public Enum EDbProviderId
        Undefined
        MicrosoftAccess
        MicrosoftSqlServer
    End Enum

    Public MustOverride ReadOnly Property IsValid() As Boolean
    Public MustOverride ReadOnly Property BaseDbProviderId() As DbConfiguration.EDbProviderId

    Default Public MustOverride ReadOnly Property ConnectionString(ByVal typeId As DbConfiguration.EDbTypeId) As String
End Class
