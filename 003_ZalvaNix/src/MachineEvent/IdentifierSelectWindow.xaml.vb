Namespace MachineEvent

    ''' <summary>
    ''' Picks one identifier object (a user or a DNC file) from its handler's list, like
    ''' DataItemSelectWindow picks a data item.
    ''' </summary>
    Partial Public Class IdentifierSelectWindow
        Private _isAccepted As Boolean = False

        Private Sub New(ByVal mw As MainWindow, ByVal title As String, ByVal items As IEnumerable, ByVal current As IdentifierObjectInterface)
            InitializeComponent()
            Me.Left = mw.Left + 25
            Me.Top = mw.Top + 25
            Me.Title = title
            For Each item As IdentifierObjectInterface In items
                Me.IdentifierListBox.Items.Add(item)
                ' Lists are reloaded, so the current object is matched by its id, not by reference.
                If current IsNot Nothing AndAlso item.ToString(IdentifierObjectInterface.ModeIdEnum.Id) = current.ToString(IdentifierObjectInterface.ModeIdEnum.Id) Then
                    Me.IdentifierListBox.SelectedItem = item
                End If
            Next
        End Sub

        ''' <summary>
        ''' Shows the list modally. Returns the chosen object, or current after Cancel or when
        ''' nothing is chosen. The window only hides itself, so it is closed here.
        ''' </summary>
        Public Shared Function Choose(ByVal mw As MainWindow, ByVal title As String, ByVal items As IEnumerable, ByVal current As IdentifierObjectInterface) As IdentifierObjectInterface
            Dim selectWindow As New IdentifierSelectWindow(mw, title, items, current)
            selectWindow.ShowDialog()
            Dim chosen As IdentifierObjectInterface = TryCast(selectWindow.IdentifierListBox.SelectedItem, IdentifierObjectInterface)
            If Not selectWindow._isAccepted OrElse chosen Is Nothing Then chosen = current
            selectWindow.Close()
            Return chosen
        End Function

        Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            _isAccepted = True
            Me.Hide()
        End Sub

        Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            _isAccepted = False
            Me.Hide()
        End Sub
    End Class

End Namespace
