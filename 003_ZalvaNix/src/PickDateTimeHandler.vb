' Helpers for a date/time picker. MakeRules builds PickerRules from the clicked element, using the
' element's tooltip as target text and its bottom-right screen corner as position.
' HandleEditDateTimeClick passes those rules to GlobalData.MyData.PickDateTime and returns the
' picked value. It falls back to the initial value when the pick does not succeed.
Imports System.Windows
Imports SfMdi703DbRules

Public Class PickDateTimeHandler
    ''' <summary>
    ''' Nothing rules yield the current time. A Nothing result, a non-success status or an exception
    ''' yields r.InitialValue, and an exception's message is shown first.
    ''' </summary>
    Public Shared Function HandleEditDateTimeClick(ByVal r As DateTimePickerForm.PickerRules) As DateTime
        If r Is Nothing Then
            Return DateTime.Now
        End If
        Try
            Dim specifyValueResult As PickDateTimeResult = GlobalData.MyData.PickDateTime(r)
            If specifyValueResult IsNot Nothing Then
                If specifyValueResult.Status = PickDateTimeResult.StatusCode.Success Then
                    Return specifyValueResult.Value
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return r.InitialValue
    End Function

    Public Shared Function MakeRules(ByVal sender As Object, ByVal earliestValue As DateTime, ByVal latestValue As DateTime, ByVal initialValue As DateTime) As DateTimePickerForm.PickerRules
        Dim target As String = ""
        Dim fe As FrameworkElement = TryCast(sender, FrameworkElement)
        Dim w As System.Drawing.Rectangle = My.Computer.Screen.WorkingArea
        ' Used when the sender is not a FrameworkElement. It is the center of the primary screen's
        ' working area: a 0–1920 by 0–1040 area gives (960, 520).
        Dim p As Point = New Point((w.Left + w.Right) / 2, (w.Top + w.Bottom) / 2)
        If fe IsNot Nothing Then
            ' Screen coordinates of the element's bottom-right corner. WPF throws here if the
            ' element is not connected to a presentation source.
            p = fe.PointToScreen(New Point(fe.ActualWidth, fe.ActualHeight))
            If fe.ToolTip IsNot Nothing Then
                target = fe.ToolTip.ToString().Trim()
            End If
        End If
        Return New DateTimePickerForm.PickerRules(target, p, earliestValue, latestValue, initialValue)
    End Function
End Class
