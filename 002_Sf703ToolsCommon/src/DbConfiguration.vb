''' <summary>
''' Database settings contract. Connection strings are looked up by database role through the
''' default indexer.
''' </summary>
Public MustInherit Class DbConfiguration
    Public Enum EDbTypeId
        Primary
        History
    End Enum

    Public Enum EDbProviderId
        Undefined
        Jet40
        SQLServer
    End Enum

    Public MustOverride ReadOnly Property IsValid() As Boolean
    Public MustOverride ReadOnly Property BaseDbProviderId() As DbConfiguration.EDbProviderId

    Default Public MustOverride ReadOnly Property ConnectionString(ByVal typeId As DbConfiguration.EDbTypeId) As String
End Class
