Imports Sf703ToolsCommon.MEvConstants

''' <summary>
''' One submitted event as a row of the history list; the property names are the list's binding
''' paths.
''' </summary>
Public Class HistoryItem
    ''' <summary>
    ''' Every field is set once by the constructor, and since no property has a setter, a row never
    ''' changes after it is added to the list.
    ''' </summary>
    Private _eventName As String = ""
    Private _eventTime As Date = Date.MinValue
    Private _identifierName As String = ""
    Private _identifierVersion As String = ""
    Private _itemData As String = ""
    Private _valueDescription As String = ""
    Private _valueData As String = ""
    ''' <summary>
    ''' The sequence warning compares against this role, so a row built with Unknown gives it no
    ''' session role to work from.
    ''' </summary>
    Private _valueRoleId As EMEvValueRoleId = EMEvValueRoleId.Unknown

    ''' <summary>
    ''' The arguments arrive in the same order as the properties below, so callers must pass all
    ''' eight in that order.
    ''' </summary>
    Public Sub New(ByVal eventName As String, ByVal eventTime As Date, ByVal identifierName As String, ByVal identifierVersion As String, ByVal itemData As String, ByVal valueDescription As String, ByVal valueData As String, ByVal valueRoleId As EMEvValueRoleId)
        _eventName = eventName
        _eventTime = eventTime
        _identifierName = identifierName
        _identifierVersion = identifierVersion
        _itemData = itemData
        _valueDescription = valueDescription
        _valueData = valueData
        _valueRoleId = valueRoleId
    End Sub

    ''' <summary>
    ''' Renaming this or any other property here means changing the matching binding path in the
    ''' history list as well.
    ''' </summary>
    Public ReadOnly Property EventName() As String
        Get
            Return _eventName
        End Get
    End Property

    ''' <summary>
    ''' The row shows the time it was built with, not the moment it was displayed.
    ''' </summary>
    Public ReadOnly Property EventTime() As Date
        Get
            Return _eventTime
        End Get
    End Property

    Public ReadOnly Property IdentifierName() As String
        Get
            Return _identifierName
        End Get
    End Property

    Public ReadOnly Property IdentifierVersion() As String
        Get
            Return _identifierVersion
        End Get
    End Property

    Public ReadOnly Property ItemData() As String
        Get
            Return _itemData
        End Get
    End Property

    Public ReadOnly Property ValueDescription() As String
        Get
            Return _valueDescription
        End Get
    End Property

    ''' <summary>
    ''' ValueData and ValueDescription are kept as separate texts, so the list can show a value's
    ''' data apart from its description.
    ''' </summary>
    Public ReadOnly Property ValueData() As String
        Get
            Return _valueData
        End Get
    End Property

    ''' <summary>
    ''' The session role of the event, which the sequence warning compares the next value with.
    ''' </summary>
    Public ReadOnly Property ValueRoleId() As EMEvValueRoleId
        Get
            Return _valueRoleId
        End Get
    End Property
End Class
