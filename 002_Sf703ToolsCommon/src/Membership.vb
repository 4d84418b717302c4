Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Pairs one container set with one item set. The membership table is named after both tables
''' (containers first), e.g. ME2StateList and ME2DataItem give ME2StateListME2DataItem, the same
''' rule ZalvaNix's Membership uses.
''' </summary>
Public Class Membership
    Public Enum EMembershipType
        Undefined
        SessionListDataItem
        StateListDataItem
    End Enum

    Public Enum EMembershipSubtypes
        None
    End Enum

    Private m_enmMembershipType As EMembershipType = EMembershipType.Undefined
    Private m_MemberContainers As IMemberContainers = Nothing
    Private m_MemberItems As IMemberItems = Nothing

    Friend Sub New(ByVal enmMembershipType As EMembershipType, ByVal oContainers As IMemberContainers, ByVal oItems As IMemberItems)
        m_enmMembershipType = enmMembershipType
        m_MemberContainers = oContainers
        m_MemberItems = oItems
    End Sub

    ''' <summary>
    ''' The containers the item belongs to; Refresh loads them.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal oItem As IMemberItem) As MemberItemContainers
        Get
            Return New MemberItemContainers(Me, oItem)
        End Get
    End Property

    Public Function ValidateItem(ByVal oItem As IMemberItem) As Boolean
        Return m_MemberItems IsNot Nothing AndAlso m_MemberItems.IsMemberItem(oItem)
    End Function

    Public ReadOnly Property MemberContainers As IMemberContainers
        Get
            Return m_MemberContainers
        End Get
    End Property

    Public ReadOnly Property TableName As String
        Get
            Return m_MemberContainers.TableName & m_MemberItems.TableName
        End Get
    End Property

    Public ReadOnly Property ItemIdField As String
        Get
            Return m_MemberItems.ItemIdField
        End Get
    End Property

    Public ReadOnly Property ContainerIdField As String
        Get
            Return m_MemberContainers.ContainerIdField
        End Get
    End Property

    Public ReadOnly Property MembershipType As EMembershipType
        Get
            Return m_enmMembershipType
        End Get
    End Property

    Public ReadOnly Property MembershipSubType As EMembershipSubtypes
        Get
            Return EMembershipSubtypes.None
        End Get
    End Property

    ''' <summary>
    ''' The KeyedItem type of the containers, as a number.
    ''' </summary>
    Public ReadOnly Property MembershipContainerType As Integer
        Get
            If m_enmMembershipType = EMembershipType.StateListDataItem Then Return KeyedItem.EKeyedItemType.MEvStateList
            Return KeyedItem.EKeyedItemType.Undefined
        End Get
    End Property
End Class
