Namespace MachineEvent
    ''' <summary>
    ''' A session or state list, built from a single table row; its values are found by record id.
    ''' </summary>
    Public MustInherit Class ValueList
        Private _recordId As Integer = 0
        Private _name As String = ""
        Private _number As Integer = 0
        Private _isModifiable As Boolean = False
        Private _isRemovable As Boolean = False

        Protected Sub New(ByVal recordId As Integer, ByVal name As String, ByVal number As Integer, ByVal isModifiable As Boolean, ByVal isRemovable As Boolean)
            _recordId = recordId
            _name = name
            _number = number
            _isModifiable = isModifiable
            _isRemovable = isRemovable
        End Sub

        Public ReadOnly Property RecordId() As Integer
            Get
                Return _recordId
            End Get
        End Property

        Public MustOverride Function ItemById(ByVal itemId As Integer) As ValueBase
    End Class
End Namespace
