' Part of the stand-in for the maker's rules library SfMdi703DbRules (not available): the common
' layout of its value dialogs, DateTimePickerForm and SelectIntegerFromRangeForm.
Friend Module ValueDialogLayout
    ''' <summary>
    ''' Puts the value control above OK and Cancel and titles the dialog with the target (what is
    ''' being specified). The dialog opens at the anchor (screen pixels), kept inside that screen's
    ''' working area, and stays on top, since its callers' windows are WPF windows, not its owner.
    ''' </summary>
    Friend Sub Arrange(ByVal frm As Form, ByVal strTarget As String, ByVal ptAnchor As System.Windows.Point, ByVal ctlValue As Control)
        Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Drawing.Point(76, 44)}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Drawing.Point(157, 44)}
        ctlValue.SetBounds(12, 12, 220, 23)
        With frm
            .Text = strTarget
            .FormBorderStyle = FormBorderStyle.FixedDialog
            .MinimizeBox = False
            .MaximizeBox = False
            .ShowInTaskbar = False
            .TopMost = True
            .ClientSize = New Drawing.Size(244, 79)
            .Controls.AddRange(New Control() {ctlValue, btnOk, btnCancel})
            .AcceptButton = btnOk
            .CancelButton = btnCancel
            .StartPosition = FormStartPosition.Manual
            Dim ptAt As New Drawing.Point(CInt(ptAnchor.X), CInt(ptAnchor.Y))
            Dim rcArea As Drawing.Rectangle = Screen.GetWorkingArea(ptAt)
            .Location = New Drawing.Point(Math.Max(rcArea.Left, Math.Min(ptAt.X, rcArea.Right - .Width)),
                                          Math.Max(rcArea.Top, Math.Min(ptAt.Y, rcArea.Bottom - .Height)))
        End With
    End Sub
End Module
