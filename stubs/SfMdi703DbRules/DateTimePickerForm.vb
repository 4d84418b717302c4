' Stand-in for SfMdi703DbRules.DateTimePickerForm, the maker's rules library (not available): a
' plain dialog that picks a date and time between the earliest and latest values of its rules.
Public Class DateTimePickerForm
    Inherits Form

    ''' <summary>
    ''' What to pick: the target (the dialog's title), where to open (screen point), the range
    ''' and the initial value.
    ''' </summary>
    Public Class PickerRules
        Public Sub New(ByVal target As String, ByVal anchor As System.Windows.Point, ByVal earliestValue As Date, ByVal latestValue As Date, ByVal initialValue As Date)
            Me.Target = target
            Me.Anchor = anchor
            Me.EarliestValue = earliestValue
            Me.LatestValue = latestValue
            Me.InitialValue = initialValue
        End Sub

        Friend ReadOnly Property Target As String
        Friend ReadOnly Property Anchor As System.Windows.Point
        Friend ReadOnly Property EarliestValue As Date
        Friend ReadOnly Property LatestValue As Date
        Public ReadOnly Property InitialValue As Date
    End Class

    Private ReadOnly m_dtpValue As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm:ss", .ShowUpDown = True}

    ''' <summary>
    ''' The picker's own limits (years 1753 to 9998) bound a range given as Date.MinValue or
    ''' Date.MaxValue; the initial value is kept inside the range.
    ''' </summary>
    Private Sub New(ByVal r As PickerRules)
        m_dtpValue.MinDate = If(r.EarliestValue < DateTimePicker.MinimumDateTime, DateTimePicker.MinimumDateTime, r.EarliestValue)
        m_dtpValue.MaxDate = If(r.LatestValue > DateTimePicker.MaximumDateTime, DateTimePicker.MaximumDateTime, r.LatestValue)
        m_dtpValue.Value = If(r.InitialValue < m_dtpValue.MinDate, m_dtpValue.MinDate, If(r.InitialValue > m_dtpValue.MaxDate, m_dtpValue.MaxDate, r.InitialValue))
        ValueDialogLayout.Arrange(Me, If(r.Target = "", "Date and time", r.Target), r.Anchor, m_dtpValue)
    End Sub

    ''' <summary>
    ''' Shows the dialog: OK gives Success with the picked value, Cancel gives Cancelled with the
    ''' initial value.
    ''' </summary>
    Public Shared Function Pick(ByVal r As PickerRules) As PickDateTimeResult
        Using frm As New DateTimePickerForm(r)
            If frm.ShowDialog() = DialogResult.OK Then
                Return PickDateTimeResult.Create(SpecifyValueResult.StatusCode.Success, frm.m_dtpValue.Value)
            End If
        End Using
        Return PickDateTimeResult.Create(SpecifyValueResult.StatusCode.Cancelled, r.InitialValue)
    End Function
End Class
