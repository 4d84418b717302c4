' Holds the containers that one member belongs to, read from the primary OLE DB database. Create
' checks the container set, the member set and the member, and returns Nothing if any check fails.
' The private setters then keep those inputs and the subtype fixed for the object's life. Refresh
' empties the list and refills it with container rows whose ids appear in a link table for the
' member. TableName builds that link table's name, and the container set's LoadFromDataRow turns
' each row into a Container.
Imports System.Data.OleDb
Imports System.Windows
Imports Sf703ToolsCommon
Imports System.Collections.Generic
Imports System.Data

Namespace Membership
    Public Class MemberContainers
        Inherits List(Of Container)
#Region "PROPERTIES"
        Private _activeMember As Member = Nothing
        Private _containers As Containers = Nothing
        Private _members As Members = Nothing
        Private _subtypeId As Membership.SubtypeIdEnum
#End Region
#Region "CONSTRUCTOR"
        Private Sub New()
        End Sub
        Private Sub New(containers As Containers, members As Members, activeMember As Member, subtypeId As Membership.SubtypeIdEnum)
            Me.Containers = containers
            Me.Members = members
            Me.ActiveMember = activeMember
            Me.SubtypeId = subtypeId
        End Sub
        ''' <summary>
        ''' Returns Nothing rather than throwing when either set is Nothing or members.IsValidMember
        ''' rejects the member, so callers must check the result.
        ''' </summary>
        Public Shared Function Create(containers As Containers, members As Members, member As Member, subTypeId As Membership.SubtypeIdEnum) As MemberContainers
            If containers Is Nothing Then
                Return Nothing
            ElseIf members Is Nothing Then
                Return Nothing
            ElseIf Not members.IsValidMember(member) Then
                Return Nothing
            Else
                Return New MemberContainers(containers, members, member, subTypeId)
            End If
        End Function
#End Region
#Region "PROPERTIES"
        ''' <summary>
        ''' Records the Member that is used to compose the list of Containers this MemberContainers is populated with.
        ''' </summary>
        Public Property ActiveMember As Member
            Get
                Return _activeMember
            End Get
            Private Set(value As Member)
                _activeMember = value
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
#End Region
#Region "METHODS"
        Public Sub Refresh()
            Me.Clear()
            Using MyConnection As New OleDbConnection(MyRoot.Configuration.DbConfig.ConnectionString(DbConfiguration.EDbTypeId.PrimaryDb))
                Try
                    ' Table and field names are placed straight into the text inside brackets,
                    ' while the member id goes through the single positional ? placeholder. OLE DB
                    ' binds parameters by position, so the @MemberId name plays no part in
                    ' matching.
                    Dim CommandText As String = String.Format("SELECT * FROM [{0}] WHERE [{1}] IN (SELECT [{2}] FROM [{3}] WHERE [{4}] = ?)", Me.Containers.TableName, Me.Containers.IdFieldName, Me.Containers.ContainerIdFieldName, Me.TableName, Me.Members.MemberIdFieldName)
                    Debug.Print(CommandText)
                    Using MyAdapter As New OleDbDataAdapter(CommandText, MyConnection)
                        MyAdapter.SelectCommand.Parameters.AddWithValue("@MemberId", Me.ActiveMember.Id)
                        Using MyDataset As New DataSet()
                            Try
                                MyAdapter.Fill(MyDataset)
                                ' When Fill created no table, this leaves the list empty, since it
                                ' was cleared above.
                                If MyDataset.Tables.Count = 0 Then Exit Sub
                                Dim MyDataTable As DataTable = MyDataset.Tables(0)
                                For Each Row As DataRow In MyDataTable.Rows
                                    Dim Item As Container = Me.Containers.LoadFromDataRow(Row, MyDataTable.Columns)
                                    ' Rows that LoadFromDataRow turns into Nothing are skipped.
                                    If Not Item Is Nothing Then Me.Add(Item)
                                Next
                            Catch ex As Exception
                                ' Errors while filling or loading rows are shown in a message box,
                                ' and the list keeps any items added before the failure. The outer
                                ' handler covers building the command and the adapter.
                                MessageBox.Show(ex.ToString)
                            End Try
                        End Using
                    End Using
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try
            End Using
        End Sub
#End Region
#Region "TableName"
        Public ReadOnly Property TableName As String
            Get
                ' Container table "X", member table "Y" and SubtypeId None give "XY", because the
                ' None suffix is empty; Identifier gives "XYIdentifier".
                Return String.Format("{0}{1}{2}", Me.Containers.TableName, Me.Members.TableName, Me.SubtypeName)
            End Get
        End Property
#End Region
#Region "SubtypeId"
        Public Property SubtypeId As Membership.SubtypeIdEnum
            Get
                Return _subtypeId
            End Get
            Private Set(value As Membership.SubtypeIdEnum)
                _subtypeId = value
            End Set
        End Property

        ''' <summary>
        ''' Delegates to Membership.SubtypeTablenameExtension, which maps the stored subtype to the
        ''' suffix that TableName appends.
        ''' </summary>
        Public Function SubtypeName() As String
            Return Membership.SubtypeTablenameExtension(SubtypeId)
        End Function
#End Region
    End Class


End Namespace
