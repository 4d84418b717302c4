' Pairs a container set with a member set according to a relationship type and hands out cached
' views of that relationship in both directions. Create maps each TypeIdEnum to collections on
' MyData. For the two picklist-to-data-item kinds, it also sets a subtype that selects the link
' table variant. The default indexed property returns a container's members, and MemberContainers
' returns a member's containers. Each keeps only its most recent view and replaces it when asked
' about a different object. SubtypeTablenameExtension supplies the suffix that MemberContainers
' appends to its link table name.
Imports ZalvaNix.Membership.ContainerMembers
Imports ZalvaNix.Membership.MemberContainers

Namespace Membership
    Public Class Membership
        Public Enum TypeIdEnum
            Unknown
            SessionListDataItem
            StateListDataItem
            DataItemIdentifier
            DataItemItemData
            SessionValue
            StateValue
        End Enum

        ''' <summary>
        ''' Selects which link table a relationship uses; of these members, only Identifier and
        ''' ItemData add a suffix to the table name.
        ''' </summary>
        Public Enum SubtypeIdEnum
            None
            Identifier
            ItemData
        End Enum
#Region "PROPERTIES"
        Private _containers As Containers = Nothing
        Private _members As Members = Nothing
        Private _containerMembers As ContainerMembers = Nothing
        Private _memberContainers As MemberContainers = Nothing
        Private _typeId As TypeIdEnum = TypeIdEnum.Unknown
        Private _subtypeId As SubtypeIdEnum
#End Region
#Region "CONSTRUCTOR"
        Private Sub New()
        End Sub
        Private Sub New(containers As Containers, members As Members, typeId As TypeIdEnum, subtypeId As SubtypeIdEnum)
            Me.Containers = containers
            Me.Members = members
            Me.TypeId = typeId
            Me.SubtypeId = subtypeId
        End Sub
        Public Shared Function Create(typeId As TypeIdEnum) As Membership
            Dim containerset As Containers = Nothing
            Dim memberset As Members = Nothing
            Dim subtypeId As SubtypeIdEnum = SubtypeIdEnum.None

            ' Unknown, or any value without a case, leaves both sets as Nothing, so Create returns
            ' Nothing; a case whose MyData collection is Nothing has the same result.
            Select Case typeId
                Case TypeIdEnum.SessionListDataItem
                    containerset = MyData.SessionLists
                    memberset = MyData.DataItems
                Case TypeIdEnum.StateListDataItem
                    containerset = MyData.StateLists
                    memberset = MyData.DataItems
                ' Both picklist-to-data-item kinds use the same two sets and differ only by
                ' subtype, which points their links at different table names.
                Case TypeIdEnum.DataItemIdentifier
                    containerset = MyData.Picklists
                    memberset = MyData.DataItems
                    subtypeId = SubtypeIdEnum.Identifier
                Case TypeIdEnum.DataItemItemData
                    containerset = MyData.Picklists
                    memberset = MyData.DataItems
                    subtypeId = SubtypeIdEnum.ItemData
                Case TypeIdEnum.SessionValue
                    containerset = MyData.Picklists
                    memberset = MyData.SessionValues
                Case TypeIdEnum.StateValue
                    containerset = MyData.Picklists
                    memberset = MyData.StateValues
            End Select
            If containerset Is Nothing OrElse memberset Is Nothing Then
                Return Nothing
            Else
                Return New Membership(containerset, memberset, typeId, subtypeId)
            End If
        End Function

        Public Shared Function SubtypeTablenameExtension(subtypeId As SubtypeIdEnum) As String
            Select Case subtypeId
                Case SubtypeIdEnum.None
                    Return ""
                Case SubtypeIdEnum.Identifier, SubtypeIdEnum.ItemData
                    Return subtypeId.ToString
                ' Any other number cast to SubtypeIdEnum ends up here and gets an STN prefix
                ' before its name text.
                Case Else
                    Return "STN" & subtypeId.ToString
            End Select
        End Function
#End Region
#Region "ContainerMembers"
        ''' <summary>
        ''' Gets the ContainerMembers for this Container.
        ''' Tries to use the existing ContainerMembers, if it is populated for this Container.
        ''' </summary>
        ''' <returns>Records ContainerMembers as the ActiveContainer</returns>
        Default Public ReadOnly Property ContainerMembers(container As Container) As ContainerMembers
            Get
                ' A cached view for an equal container is refreshed before it is reused, so each
                ' read queries again. Equals is called on the cached ActiveContainer, so a Nothing
                ' argument simply fails to match.
                If _containerMembers IsNot Nothing AndAlso _containerMembers.ActiveContainer.Equals(container) Then
                    _containerMembers.Refresh()
                    Return _containerMembers
                Else
                    _containerMembers = Nothing
                End If

                ' An invalid container clears the cache and returns Nothing; a valid one gets a
                ' new view, which is refreshed at once.
                If Me.Containers.IsValidContainer(container) Then
                    _containerMembers = Global.ZalvaNix.Membership.ContainerMembers.Create(Me.Containers, Me.Members, container)
                    _containerMembers.Refresh()
                Else
                    _containerMembers = Nothing
                End If

                Return _containerMembers
            End Get
        End Property
#End Region
#Region "MemberContainers"
        Public ReadOnly Property MemberContainers(member As Member) As MemberContainers
            Get
                ' Unlike the container direction, a cached view is returned without Refresh, and a
                ' new one is not refreshed either, so callers must call Refresh to load its rows.
                If _memberContainers IsNot Nothing AndAlso _memberContainers.ActiveMember.Equals(member) Then
                    Return _memberContainers
                Else
                    _memberContainers = Nothing
                End If

                If Me.Members.IsValidMember(member) Then
                    ' Create can still return Nothing, which is then cached and returned. Passing
                    ' this object's SubtypeId makes the view query that subtype's link table.
                    _memberContainers = Global.ZalvaNix.Membership.MemberContainers.Create(Me.Containers, Me.Members, member, Me.SubtypeId)
                Else
                    _memberContainers = Nothing
                End If

                Return _memberContainers
            End Get
        End Property
#End Region
#Region "PROPERTIES"
        Public Property Containers As Containers
            Get
                Return _containers
            End Get
            Private Set(value As Containers)
                _containers = value
            End Set
        End Property

        Public Property Members As Members
            Get
                Return _members
            End Get
            Private Set(value As Members)
                _members = value
            End Set
        End Property
#Region "TypeId"
        Public Property TypeId As TypeIdEnum
            Get
                Return _typeId
            End Get
            Private Set(value As TypeIdEnum)
                _typeId = value
            End Set
        End Property
#End Region
#Region "SubtypeId"
        Public Property SubtypeId As SubtypeIdEnum
            Get
                Return _subtypeId
            End Get
            Private Set(value As SubtypeIdEnum)
                _subtypeId = value
            End Set
        End Property
#End Region
#End Region
    End Class
End Namespace
