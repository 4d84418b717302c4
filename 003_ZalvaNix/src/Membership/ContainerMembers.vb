' Holds a list of Member items tied to one active container, along with the Containers and Members
' collections it was built from. Instances come only from Create, which returns Nothing unless
' both collections exist and the container passes the Containers validity check.
Imports System.Collections.Generic

Namespace Membership
    Public Class ContainerMembers
        Inherits List(Of Member)

        Private _activeContainer As Container = Nothing
        Private _containers As Containers = Nothing
        Private _members As Members = Nothing

        ''' <summary>
        ''' Both constructors are private, so Create is the only way to build an instance.
        ''' </summary>
        Private Sub New()

        End Sub

        Private Sub New(containers As Containers, members As Members, activeContainer As Container)
            MyBase.New()
            Me.Containers = containers
            Me.Members = members
            Me.ActiveContainer = activeContainer
        End Sub

        Public Shared Function Create(containers As Containers, members As Members, container As Container) As ContainerMembers
            ' Returns Nothing instead of throwing when a collection is missing or the container is
            ' rejected. OrElse stops before IsValidContainer could be called on a Nothing
            ' collection.
            If containers Is Nothing OrElse members Is Nothing OrElse Not containers.IsValidContainer(container) Then
                Return Nothing
            End If
            Return New ContainerMembers(containers, members, container)
        End Function

        Public Property ActiveContainer As Container
            Get
                Return _activeContainer
            End Get
            Private Set(value As Container)
                _activeContainer = value
            End Set
        End Property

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

        Public Sub Refresh()

        End Sub
    End Class
End Namespace
