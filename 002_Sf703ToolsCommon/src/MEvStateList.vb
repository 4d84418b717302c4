''' <summary>
''' Represents one named machine-event state list, loaded from a database row by MEvStateLists, and
''' exposes it both as a value list and as a member container. Identity rests on RecordId, which
''' serves as both the keyed item id and the container id. Two lists are equal only when they have
''' exactly the same runtime type and the same RecordId. The list's values and its parent collection
''' are fetched lazily on first use.
''' </summary>
Public Class MEvStateList
  Inherits MEvValueList
  Implements IMemberContainer

  ''' <summary>
  ''' Used by MakeUninitialized, so such a list keeps the field defaults: RecordId 0, empty Name,
  ''' Number 0, and neither modify nor remove rights.
  ''' </summary>
  Private Sub New()
  End Sub

  Friend Sub New(ByRef oParent As MEvStateLists, ByVal intRecordId As Integer, ByVal intNumber As Integer, ByVal strName As String, ByVal blnOkToModify As Boolean, ByVal blnOkToRemove As Boolean)
    MyBase.New()

    Me.Parent = oParent
    Me.RecordId = intRecordId
    Me.Number = intNumber
    Me.Name = strName
    Me.OkToModify = blnOkToModify
    Me.OkToRemove = blnOkToRemove
  End Sub
  Public Shared Function MakeUninitialized() As MEvStateList
    Return New MEvStateList
  End Function

#Region "MEvValueList"
  Public Overrides ReadOnly Property KeyedItemId As Integer
    Get
      Return Me.RecordId
    End Get
  End Property
  Public Overrides ReadOnly Property KeyedItemType As KeyedItem.EKeyedItemType
    Get
      Return KeyedItem.EKeyedItemType.MEvStateList
    End Get
  End Property
#End Region
#Region "IMemberContainer"
  Public ReadOnly Property ContainerId As Integer Implements IMemberContainer.ContainerId
    Get
      Return Me.RecordId
    End Get
  End Property
  Public ReadOnly Property ContainerKey As String Implements IMemberContainer.ContainerKey
    Get
      Return Me.KeyValue
    End Get
  End Property
  Public ReadOnly Property ContainerName As String Implements IMemberContainer.ContainerName
    Get
      Return Me.Name
    End Get
  End Property
  Public ReadOnly Property ContainerTypeName As String Implements IMemberContainer.ContainerTypeName
    Get
      Return "Machine Event State List"
    End Get
  End Property
#End Region
#Region "IEquatable<IMemberContainer>"
  Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
    If Me.IsValidType(obj) Then
      Return Me.Equals(TryCast(obj, MEvStateList))
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Both other Equals overloads route here, and an exact type check comes before the RecordId
  ''' comparison, so an instance of a derived type never equals a MEvStateList.
  ''' </summary>
  Public Overloads Function Equals(ByVal obj As MEvStateList) As Boolean
    If Me.IsValidType(obj) Then
      Return Me.RecordId = obj.RecordId
    Else
      Return False
    End If
  End Function
  Public Overloads Function Equals(ByVal obj As IMemberContainer) As Boolean Implements IEquatable(Of IMemberContainer).Equals
    If Me.IsValidType(obj) Then
      Return Me.Equals(TryCast(obj, MEvStateList))
    Else
      Return False
    End If
  End Function
#End Region
#Region "IMemberContainers"
  Public Function IsMemberContainer(ByVal obj As Object) As Boolean Implements IMemberContainer.IsMemberContainer
    Return Me.IsValidType(obj)
  End Function

#End Region

  Public Property RecordId As Integer
    Get
      Return m_intRecordId
    End Get
    Friend Set(value As Integer)
      m_intRecordId = value
    End Set
  End Property

  Public Property Name As String
    Get
      Return m_strName
    End Get
    Friend Set(value As String)
      ' Trims the name, so a Nothing value would throw here.
      m_strName = value.Trim
    End Set
  End Property

  Public Property Number As Integer
    Get
      Return m_intNumber
    End Get
    Friend Set(value As Integer)
      m_intNumber = value
    End Set
  End Property
#Region " Private data "
  Private m_intRecordId As Integer = 0
  Private m_strName As String = ""
  Private m_intNumber As Integer = 0
  Private m_Values As MEvStateValues = Nothing
  Private m_Parent As MEvStateLists = Nothing
  Private m_blnOkToModify As Boolean = False
  Private m_blnOkToRemove As Boolean = False
#End Region


  ''' <summary>
  ''' Compares exact runtime types rather than using TypeOf, so derived types are rejected; Nothing
  ''' gives False.
  ''' </summary>
  Public Function IsValidType(ByVal obj As Object) As Boolean Implements IMemberContainer.IsValidType
    If obj Is Nothing Then
      Return False
    Else
      Return obj.GetType.Equals(Me.GetType)
    End If
  End Function
  Public Overrides ReadOnly Property ValueListKey As String
    Get
      Return Me.KeyValue
    End Get
  End Property
  Public Overrides ReadOnly Property ValueListName As String
    Get
      Return Me.Name
    End Get
  End Property
  Public Overrides ReadOnly Property ValueListNumber As Integer
    Get
      Return Me.Number
    End Get
  End Property
  Public Overrides ReadOnly Property ValueListValues As MEvValueCollection
    Get
      Return Me.Values
    End Get
  End Property

  ''' <summary>
  ''' Created on first read with this list as owner and kept after that.
  ''' </summary>
  Friend ReadOnly Property Values As MEvStateValues
    Get
      If m_Values Is Nothing Then m_Values = New MEvStateValues(Me)
      Return m_Values
    End Get
  End Property
  Friend Property Parent As MEvStateLists
    Get
      ' When no parent was given, falls back to the shared state-lists collection of
      ' MyData.MachineEventHandler.
      If m_Parent Is Nothing Then m_Parent = MyData.MachineEventHandler.StateLists
      Return m_Parent
    End Get
    Set(ByVal Value As MEvStateLists)
      m_Parent = Value
    End Set
  End Property

  Public Property OkToModify As Boolean
    Get
      Return m_blnOkToModify
    End Get
    Friend Set(value As Boolean)
      m_blnOkToModify = value
    End Set
  End Property
  Public Property OkToRemove As Boolean
    Get
      Return m_blnOkToRemove
    End Get
    Friend Set(value As Boolean)
      m_blnOkToRemove = value
    End Set
  End Property
End Class
