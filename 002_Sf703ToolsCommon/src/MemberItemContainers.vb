Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' The containers one item belongs to, read once from the parent's membership table and indexed by
''' ContainerKey.
''' </summary>
Public Class MemberItemContainers
    Inherits Generic.List(Of IMemberContainer)

    Private m_MemberItem As IMemberItem = Nothing

    Private TableName As String = ""
    Private ItemIdField As String = ""
    Private ContainerIdField As String = ""

    Private m_enmMembershipType As Membership.EMembershipType = Membership.EMembershipType.Undefined
    Private m_enmMembershipSubType As Membership.EMembershipSubtypes = Membership.EMembershipSubtypes.None

    Private m_intMembershipContainerType As Integer = 0

    Private m_MemberContainers As IMemberContainers = Nothing

    Private m_blnIsValid As Boolean = False

    Private IsRefreshed As Boolean = False

    Private m_Dictionary As New Generic.Dictionary(Of String, IMemberContainer)

    Private Sub New()
        ' This constructor is never called
    End Sub

    ''' <summary>
    ''' If oParent is Nothing or rejects the item, IsValid stays False and all fields keep their
    ''' defaults. Refresh then loads nothing.
    ''' </summary>
    Friend Sub New(oParent As Membership, oItem As IMemberItem)

        If oParent IsNot Nothing Then
            If oParent.ValidateItem(oItem) Then
                ' The Item was valid
                Me.m_MemberItem = oItem ' We have a valid Item

                ' These settings are taken from the parent once, here. Refresh uses them to build
                ' the query.
                Me.MemberContainers = oParent.MemberContainers '' Set from Parent
                Me.TableName = oParent.TableName '' Set from Parent
                Me.ItemIdField = oParent.ItemIdField '' Set from Parent
                Me.ContainerIdField = oParent.ContainerIdField '' Set from Parent
                Me.MembershipType = oParent.MembershipType '' Set from Parent
                Me.MembershipSubType = oParent.MembershipSubType '' Set from Parent
                Me.MembershipContainerType = oParent.MembershipContainerType '' Set from Parent

                Me.IsValid = True ' We have a valid Item
            End If
        End If
    End Sub

    Friend Property MembershipType As Membership.EMembershipType
        Get
            Return Me.m_enmMembershipType
        End Get
        Private Set(value As Membership.EMembershipType)
            Me.m_enmMembershipType = value
        End Set
    End Property

    Friend Property MembershipSubType As Membership.EMembershipSubtypes
        Get
            Return Me.m_enmMembershipSubType
        End Get
        Private Set(value As Membership.EMembershipSubtypes)
            Me.m_enmMembershipSubType = value
        End Set
    End Property

    Friend Property MembershipContainerType As Integer
        Get
            Return Me.m_intMembershipContainerType
        End Get
        Set(value As Integer)
            Me.m_intMembershipContainerType = value
        End Set
    End Property

    Public Property MemberItem As IMemberItem
        Get
            Return Me.m_MemberItem
        End Get
        Private Set(value As IMemberItem)
            Me.m_MemberItem = value
        End Set
    End Property

    Private Property MemberContainers As IMemberContainers
        Get
            Return Me.m_MemberContainers
        End Get
        Set(value As IMemberContainers)
            Me.m_MemberContainers = value
        End Set
    End Property

    Public Property IsValid() As Boolean
        Get
            Return Me.m_blnIsValid
        End Get
        Private Set(value As Boolean)
            Me.m_blnIsValid = value
        End Set
    End Property

    ''' <summary>
    ''' Loads once per instance once a load has succeeded; a failed load is tried again by the
    ''' next call. An invalid instance is cleared on every call and never marked refreshed.
    ''' </summary>
    Public Sub Refresh()
        If Me.IsRefreshed Then
            Return ' Already refreshed
        End If

        Me.Clear()
        Me.m_Dictionary.Clear()

        If Not Me.IsValid Then
            Return
        End If

        Try

            Using oConnection As New Data.OleDb.OleDbConnection(DbConfig(DbConfiguration.EDbTypeId.PrimaryDb))
                oConnection.Open()

                Dim cmd As Data.OleDb.OleDbCommand = oConnection.CreateCommand()

                ' The item id goes in as a positional OLE DB parameter. OLE DB binds "?" by order,
                ' so the name passed to AddWithValue is not used.
                cmd.CommandText = "SELECT " & SQLDelimit(Me.ContainerIdField) & _
                    "  FROM " & SQLDelimit(Me.TableName) & _
                    " WHERE " & SQLTableField(Me.TableName, Me.ItemIdField) & _
                    " = ?"
                cmd.Parameters.AddWithValue("?", Me.MemberItem.ItemId)

                Using odr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                    Dim oContainer As IMemberContainer

                    With Me.MemberContainers
                        While odr.Read()
                            ' Rows with a null container id are skipped.
                            If Not odr.IsDBNull(0) Then
                                oContainer = .ContainerById(CType(odr(0), Integer))
                                Me.Add(oContainer)
                                ' A repeated ContainerKey makes Dictionary.Add throw. The catch
                                ' below then ends the read and keeps the rows loaded so far,
                                ' without marking the instance refreshed.
                                Me.m_Dictionary.Add(oContainer.ContainerKey, oContainer)
                            End If
                        End While
                    End With
                End Using
            End Using
            ' Set only after a full load, so a failed or partial load is retried by later calls.
            Me.IsRefreshed = True
        Catch ex As Exception

        End Try
    End Sub

End Class
