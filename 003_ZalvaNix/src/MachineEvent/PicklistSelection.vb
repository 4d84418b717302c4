' Finds the picklist attached to a PicklistClient through the Membership system. GetPicklist
' checks the client and client type and builds the object. The lookup waits until SelectedPicklist
' is first read. The client type is then mapped to a Membership type, the client's member
' containers are refreshed, and the first container is taken as the Picklist. The result, even
' Nothing, is cached after the first attempt, so the lookup runs at most once per instance.
Imports ZalvaNix.Membership

Namespace MachineEvent
Public Class PicklistSelection

    Private Sub New()
    End Sub
    Private Sub New(ByVal thisClient As PicklistClient, ByVal thisClientType As PicklistClient.ClientTypeEnum)
        Me.Client = thisClient
        Me.ClientType = thisClientType
    End Sub

    Public Shared Function GetPicklist(ByVal thisClient As PicklistClient, _
                                   ByVal clientType As PicklistClient.ClientTypeEnum) As PicklistSelection
        If thisClient Is Nothing Then Return Nothing
        ' Rejects integers cast to the enum that have no named member, such as CType(99,
        ' ClientTypeEnum).
        If Not [Enum].IsDefined(GetType(PicklistClient.ClientTypeEnum), clientType) Then Return Nothing
        Return New PicklistSelection(thisClient, clientType)
    End Function

    Private _Client As PicklistClient = Nothing
    Public Property Client() As PicklistClient
        Get
            Return Me._Client
        End Get
        Private Set(ByVal value As PicklistClient)
            Me._Client = value
        End Set
    End Property


    Private _clientType As PicklistClient.ClientTypeEnum = PicklistClient.ClientTypeEnum.DataItemIdentifier
    Public Property ClientType() As PicklistClient.ClientTypeEnum
        Get
            Return Me._clientType
        End Get
        Private Set(ByVal value As PicklistClient.ClientTypeEnum)
            Me._clientType = value
        End Set
    End Property

    Private _selectedPicklist As Picklist = Nothing
    Public Property SelectedPicklist() As Picklist
        Get
            ' A stored Nothing is returned as is once IsInitialized is set, so a client with no
            ' picklist does not trigger repeated database lookups.
            If Me._selectedPicklist Is Nothing AndAlso Not Me.IsInitialized Then Me.InitializeSelectedPicklist()
            Return Me._selectedPicklist
        End Get
        Private Set(ByVal value As Picklist)
            ' Every assignment, including Nothing, marks the lookup as done.
            Me._selectedPicklist = value
            Me.IsInitialized = True
        End Set
    End Property

    Private _isInitialized As Boolean
    Private Property IsInitialized() As Boolean
        Get
            Return Me._isInitialized
        End Get
        Set(ByVal value As Boolean)
            Me._isInitialized = value
        End Set
    End Property

    Private Sub InitializeSelectedPicklist()
        ' Assigning Nothing first marks the selection as initialized before any lookup. Even the
        ' early return below, or a thrown exception, therefore leaves the instance from trying
        ' again.
        Me.SelectedPicklist = Nothing

        Dim m As Membership.Membership = Membership.Membership.Create(Me.ClientTypeToMembershipType)
        If Not m Is Nothing Then
            Dim MemberContainers As Membership.MemberContainers
            MemberContainers = m.MemberContainers(Me.Client.ToMembershipMember)
            If MemberContainers Is Nothing Then
                Return
            End If
            MemberContainers.Refresh()
            For Each container As Membership.Container In MemberContainers
                ' Only the first container is considered. TryCast yields Nothing if that container
                ' is not a Picklist, and no later container is checked.
                Me.SelectedPicklist = TryCast(container, Picklist)
                Exit For
            Next
        End If
    End Sub

    Private Function ClientTypeToMembershipType() As Membership.Membership.TypeIdEnum
        Return PicklistSelection.ClientTypeToMembershipType(Me.ClientType)
    End Function

    Public Shared Function ClientTypeToMembershipType(ByVal clientType As PicklistClient.ClientTypeEnum) As Membership.Membership.TypeIdEnum
        Select Case clientType
            Case PicklistClient.ClientTypeEnum.DataItemIdentifier
                Return Membership.Membership.TypeIdEnum.DataItemIdentifier
            Case PicklistClient.ClientTypeEnum.DataItemItemData
                Return Membership.Membership.TypeIdEnum.DataItemItemData
            Case PicklistClient.ClientTypeEnum.SessionValue
                Return Membership.Membership.TypeIdEnum.SessionValue
            Case PicklistClient.ClientTypeEnum.StateValue
                Return Membership.Membership.TypeIdEnum.StateValue
            ' Any value without a mapping, such as one cast from an undefined integer, becomes
            ' Unknown.
            Case Else
                Return Membership.Membership.TypeIdEnum.Unknown
        End Select
    End Function
End Class
End Namespace
