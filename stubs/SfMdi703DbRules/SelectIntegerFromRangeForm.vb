' Stand-in for SfMdi703DbRules.SelectIntegerFromRangeForm, the maker's rules library (not
' available): a plain dialog that selects a whole number between the minimum and maximum of its
' rules.
Public Class SelectIntegerFromRangeForm
    Inherits Form

    ''' <summary>
    ''' What to select: the target (the dialog's title), where to open (screen point), the range
    ''' and the initial value.
    ''' </summary>
    Public Class SelectRules
        Public Sub New(ByVal target As String, ByVal anchor As System.Windows.Point, ByVal minimum As Integer, ByVal maximum As Integer, ByVal initialValue As Integer)
            Me.Target = target
            Me.Anchor = anchor
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.InitialValue = initialValue
        End Sub

        Friend ReadOnly Property Target As String
        Friend ReadOnly Property Anchor As System.Windows.Point
        Friend ReadOnly Property Minimum As Integer
        Friend ReadOnly Property Maximum As Integer
        Public ReadOnly Property InitialValue As Integer
    End Class

    Private ReadOnly m_nudValue As New NumericUpDown

    ''' <summary>
    ''' The initial value is kept inside the range.
    ''' </summary>
    Private Sub New(ByVal r As SelectRules)
        m_nudValue.Minimum = r.Minimum
        m_nudValue.Maximum = r.Maximum
        m_nudValue.Value = Math.Max(r.Minimum, Math.Min(r.Maximum, r.InitialValue))
        ValueDialogLayout.Arrange(Me, If(r.Target = "", "Number", r.Target), r.Anchor, m_nudValue)
    End Sub

    ''' <summary>
    ''' Shows the dialog: OK gives Okay with the selected value, Cancel gives Cancelled with the
    ''' initial value.
    ''' </summary>
    Public Shared Function SelectInteger(ByVal r As SelectRules) As SelectIntegerFromRangeResult
        Using frm As New SelectIntegerFromRangeForm(r)
            If frm.ShowDialog() = DialogResult.OK Then
                Return SelectIntegerFromRangeResult.Create(SpecifyValueResult.StatusCode.Okay, CInt(frm.m_nudValue.Value))
            End If
        End Using
        Return SelectIntegerFromRangeResult.Create(SpecifyValueResult.StatusCode.Cancelled, r.InitialValue)
    End Function
End Class
