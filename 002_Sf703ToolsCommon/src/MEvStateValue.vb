''' <summary>
''' Holds one value of a machine-event state list: its number, label, description, whether it
''' carries extra data and of which type, and the IsFixed and IsForced flags. Every value comes in
''' through the public constructor. Most setters are private, so only Parent and
''' StandardMissingValueRule can change afterwards. The overrides pass these properties on to the
''' MEvDataValue and KeyedItem contracts, with RecordId as the keyed id.
''' </summary>
Public Class MEvStateValue
  Inherits MEvDataValue

  Private Sub New()
  End Sub
  ''' <summary>
  ''' Label, description and data description are trimmed by their setters, so none of strLabel,
  ''' strDescription or strDataDescription may be Nothing.
  ''' </summary>
  Public Sub New(ByVal oParent As MEvStateValues, ByVal intRecordId As Integer, ByVal intNumber As Integer, ByVal strLabel As String, ByVal strDescription As String, ByVal blnHasData As Boolean, ByVal enmDataTypeId As MEvConstants.EMEvValueDataTypeId, ByVal strDataDescription As String, ByVal blnIsFixed As Boolean, ByVal blnIsForced As Boolean)
    MyBase.New()

    Me.Parent = oParent
    Me.RecordId = intRecordId
    Me.Number = intNumber
    Me.RRCLabel = strLabel
    Me.Description = strDescription
    Me.HasData = blnHasData
    Me.DataTypeId = enmDataTypeId
    Me.DataDescription = strDataDescription
    Me.IsFixed = blnIsFixed
    Me.IsForced = blnIsForced
  End Sub

#Region "MEvDataValue"
  Public Overrides ReadOnly Property DataValueDataDescription As String
    Get
      Return Me.DataDescription
    End Get
  End Property
  Public Overrides ReadOnly Property DataValueDataTypeId As MEvConstants.EMEvValueDataTypeId
    Get
      Return Me.DataTypeId
    End Get
  End Property
  Public Overrides ReadOnly Property DataValueDataTypeName As String
    Get
      Return Me.DataTypeName
    End Get
  End Property
  Public Overrides ReadOnly Property DataValueHasData As Boolean
    Get
      Return Me.HasData
    End Get
  End Property
  Public Overrides ReadOnly Property DataValueRRCLabel As String
    Get
      Return Me.RRCLabel
    End Get
  End Property
#End Region
#Region "KeyedItem"
  Public Overrides ReadOnly Property KeyedItemId As Integer
    Get
      Return Me.RecordId
    End Get
  End Property
  Public Overrides ReadOnly Property KeyedItemType As KeyedItem.EKeyedItemType
    Get
      Return KeyedItem.EKeyedItemType.MEvStateValue
    End Get
  End Property
#End Region

#Region " Private data "
  Friend Property DataDescription As String
    Get
      Return m_strDataDescription
    End Get
    Private Set(value As String)
      m_strDataDescription = value.Trim
    End Set
  End Property
  Friend Property DataTypeId As MEvConstants.EMEvValueDataTypeId
    Get
      Return m_enmDataTypeId
    End Get
    Private Set(value As MEvConstants.EMEvValueDataTypeId)
      m_enmDataTypeId = value
    End Set
  End Property
  Friend ReadOnly Property DataTypeName As String
    Get
      ' Looked up on each read from DataTypeId through MEvConstants.ValueDataTypeName, so it
      ' always follows the stored type id.
      Return MEvConstants.ValueDataTypeName(Me.DataTypeId)
    End Get
  End Property
  Friend Property HasData As Boolean
    Get
      Return m_blnHasData
    End Get
    Private Set(value As Boolean)
      m_blnHasData = value
    End Set
  End Property
  Friend Property RRCLabel As String
    Get
      Return m_strRRCLabel
    End Get
    Private Set(value As String)
      m_strRRCLabel = value.Trim
    End Set
  End Property
  Friend Property RecordId As Integer
    Get
      Return m_intRecordId
    End Get
    Private Set(value As Integer)
      m_intRecordId = value
    End Set
  End Property
  ''' <summary>
  ''' The constructor does not set this, so it starts as NotStandardValue. MEvStateDataPoints.Create
  ''' passes it to AddCategoryState when it builds this value's category.
  ''' </summary>
  Friend Property StandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule
    Get
      Return m_StandardMissingValueRule
    End Get
    Set(value As Cht7DayDataCategory.EStandardMissingValueRule)
      m_StandardMissingValueRule = value
    End Set
  End Property

  Friend Property Parent As MEvStateValues
    Get
      Return m_Parent
    End Get
    Set(value As MEvStateValues)
      m_Parent = value
    End Set
  End Property
  Friend Property Number As Integer
    Get
      Return m_intNumber
    End Get
    Private Set(value As Integer)
      m_intNumber = value
    End Set
  End Property
  Friend Property Description As String
    Get
      Return m_strDescription
    End Get
    Private Set(value As String)
      m_strDescription = value.Trim
    End Set
  End Property
  Friend Property IsFixed As Boolean
    Get
      Return m_blnIsFixed
    End Get
    Private Set(value As Boolean)
      m_blnIsFixed = value
    End Set
  End Property
  Friend Property IsForced As Boolean
    Get
      Return m_blnIsForced
    End Get
    Private Set(value As Boolean)
      m_blnIsForced = value
    End Set
  End Property

  Private m_strDataDescription As String = ""
  ''' <summary>
  ''' Text stays the data type until the constructor sets one.
  ''' </summary>
  Private m_enmDataTypeId As MEvConstants.EMEvValueDataTypeId = MEvConstants.EMEvValueDataTypeId.Text
  Private m_strRRCLabel As String = ""
  Private m_blnHasData As Boolean = False
  Private m_intRecordId As Integer = 0
  Private m_StandardMissingValueRule As Cht7DayDataCategory.EStandardMissingValueRule = Cht7DayDataCategory.EStandardMissingValueRule.NotStandardValue
  Private m_Parent As MEvStateValues = Nothing
  Private m_intNumber As Integer = 0
  Private m_strDescription As String = ""
  Private m_blnIsFixed As Boolean = False
  Private m_blnIsForced As Boolean = False
#End Region
End Class 'MEvStateValue
