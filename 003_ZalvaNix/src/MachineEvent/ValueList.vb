Namespace MachineEvent
    ''' <summary>
    ''' A session or state list, built from a single table row; its values are found by record id.
    ''' Only the record id is read back, so the row's other values are not kept.
    ''' </summary>
    Public MustInherit Class ValueList
        Private _recordId As Integer = 0

        Protected Sub New(ByVal recordId As Integer, ByVal name As String, ByVal number As Integer, ByVal isModifiable As Boolean, ByVal isRemovable As Boolean)
            _recordId = recordId
        End Sub

        Public ReadOnly Property RecordId() As Integer
            Get
                Return _recordId
            End Get
        End Property

        Public MustOverride Function ItemById(ByVal itemId As Integer) As ValueBase
    End Class
End Namespace
