''' <summary>
''' Interaction logic for ErrorWindow.xaml
''' </summary>
Partial Public Class ErrorWindow
    Inherits System.Windows.Window
    ''' <summary>
    ''' The OK button closes this window and also shuts down the whole application, so acknowledging
    ''' the error ends the program.
    ''' </summary>
    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
        System.Windows.Application.Current.Shutdown()
    End Sub
    ''' <summary>
    ''' Takes the title from the product name and the message from the reason the application is not
    ''' ready to run.
    ''' </summary>
    Private Sub ErrorWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Title = GlobalData.MyRoot.Info.ProductName
        Me.messageBlock.Text = GlobalData.MyRoot.NotReadyToRunReason
    End Sub
End Class
