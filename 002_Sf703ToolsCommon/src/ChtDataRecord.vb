''' <summary>
''' Base for a displayable record. Key identifies it inside a FormatContext, and FormatForDisplay
''' renders it.
''' </summary>
Public MustInherit Class ChtDataRecord

    Public MustOverride ReadOnly Property Key() As String
    ''' <summary>
    ''' Per-render state: which context type applies, and which records have been handled so far.
    ''' </summary>
    Public Class FormatContext
        Public Enum ContextTypeId
            Singleton
            ConsolidatedPoint
            Mark        'Thes will get decorators, add these formats carefully because they might have unanticipated interactions with existing formats.
        End Enum

        Private _typeId As ContextTypeId = ContextTypeId.Singleton
        Public Property TypeId() As ContextTypeId
            Get
                Return Me._typeId
            End Get
            Private Set(ByVal value As ContextTypeId)
                Me._typeId = value
            End Set
        End Property
        Private myDictionary As New Dictionary(Of String, ChtDataRecord)

        ' Provide a way not to construct a data point.
        Private Sub New()
            ' Use the same Create() method rather than constructing a default.
        End Sub
        Private Sub New(ByVal typeId As ContextTypeId)
            Me.TypeId = typeId
        End Sub
        ''' <summary>
        ''' An enum value that is not defined falls back to a Singleton context instead of failing.
        ''' </summary>
        Public Shared Function Create(ByVal typeId As ContextTypeId) As FormatContext
            If [Enum].IsDefined(GetType(ContextTypeId), typeId) Then
                Return New FormatContext(typeId)
            Else
                ' Just use singleton type context.
                Return New FormatContext(ContextTypeId.Singleton)
            End If
        End Function

        ''' <summary>
        ''' De-duplicates by Key, so ProcessedCount counts distinct keys, not calls. A Nothing Key
        ''' throws from the Dictionary.
        ''' </summary>
        Public Sub AppendToProcessedList(ByVal dr As ChtDataRecord)
            If Not Me.myDictionary.ContainsKey(dr.Key) Then
                Me.myDictionary.Add(dr.Key, dr)
            End If
        End Sub

        Public ReadOnly Property ProcessedCount() As Integer
            Get
                Return Me.myDictionary.Count
            End Get
        End Property

        Private _hasDisplayedIdentifier As Boolean = False
        Public Property HasDisplayedIdentifier() As Boolean
            Get
                Return Me._hasDisplayedIdentifier
            End Get
            Set(ByVal value As Boolean)
                Me._hasDisplayedIdentifier = True
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Format for displaying this data item. Default is to use current data to display each data item.
    ''' In certain contexts, we might display data items using only the most recent value.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EFormat
        CurrentData
        MostRecentData
        Identifier
    End Enum
    Public MustOverride Function FormatForDisplay(ByVal enmFormat As EFormat, ByVal context As ChtDataRecord.FormatContext) As String
End Class
