Imports System.Windows
Imports Sf703ToolsCommon

''' <summary>
''' Logic for the popup window for selecting a machine tool for RemoteRequestCommand operations
''' </summary>
Partial Public Class MachineToolSelectWindow
    Inherits Window

#Region "Constructors"

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Private Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Constructor for a MachineToolSelectWindow
    ''' </summary>
    ''' <param name="mw">The MainWindow that owns this select window</param>
    ''' <param name="defaultSelection">The default selection (LocalInstance)</param>
    ''' <param name="machines">The MachineTools list to select from</param>
    Public Sub New(ByVal mw As MainWindow, ByVal defaultSelection As MachineTool, ByVal machines As MachineTools)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Left = mw.Left + 25
        ' WindowStartupLocation is Manual, so these offsets place the dialog 25 units right of
        ' and below the owner's corner.
        Me.Top = mw.Top + 25
        Me.DefaultSelection = defaultSelection
        ' Stored for the Loaded handler, which fills the list box when the window is shown.
        Me.Machines = machines

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Get the selected MachineTool
    ''' </summary>
    ''' <returns>The selected MachineTool, or the DefaultSelection if canceled or no selection</returns>
    Public ReadOnly Property SelectedMachineTool() As MachineTool
        Get
            ' The whole single-line If, Return included, runs only when OK was clicked; OK
            ' with no selection, or with a selected item that is not a MachineTool, still
            ' yields the default.
            If Me.IsAccepted Then Dim mt As MachineTool = TryCast(Me.MachineToolListBox.SelectedItem, MachineTool) : Return If(mt Is Nothing, Me.DefaultSelection, mt)
            Return Me.DefaultSelection
        End Get
    End Property

    ''' <summary>
    ''' IsAccepted of the Dialog
    ''' </summary>
    Private Property IsAccepted() As Boolean = False

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Occurs when OK button is clicked
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' This flag is what makes SelectedMachineTool return the list choice instead of the
        ' default.
        Me.IsAccepted = True
        ' Hide rather than Close keeps the list box and its selection readable through
        ' SelectedMachineTool.
        Me.Hide()

    End Sub

    ''' <summary>
    ''' Occurs when Cancel button is clicked
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Cleared so a reused window that was accepted before returns the default after a
        ' cancel.
        Me.IsAccepted = False
        Me.Hide()

    End Sub

#End Region

#Region "Private variables and properties"

    ''' <summary>
    ''' DefaultSelection of the Dialog (LocalInstance)
    ''' </summary>
    Private Property DefaultSelection() As MachineTool = Nothing

#End Region

#Region "Bindings"

    ''' <summary>
    ''' Occurs when the Window is loaded
    ''' </summary>
    Private Sub MachineToolSelectWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'Set focus to the list box
        Me.MachineToolListBox.Focus()

        'Copy the machine list to the MachineToolListBox visible to the user
        With Me.MachineToolListBox
            ' Cleared first so entries are never duplicated.
            .Items.Clear()
            If Me.Machines IsNot Nothing Then
                For Each mtBase As MachineToolBase In Me.Machines
                    Dim mt As MachineTool = TryCast(mtBase, MachineTool)
                    ' Only remote-request-enabled tools are listed; if the default is not
                    ' among them, nothing is preselected.
                    If mt IsNot Nothing AndAlso mt.IsRemoteRequestCommandEnabled Then
                        .Items.Add(mt)
                        If mt.Equals(Me.DefaultSelection) Then
                            .SelectedItem = mt
                        End If
                    End If
                Next
            End If
        End With

    End Sub

    ''' <summary>
    ''' Get/Set the list of configured machine tools
    ''' </summary>
    ''' <value>Destination list of machine tools (total list of available machines)</value>
    Private Property Machines As MachineTools = Nothing

#End Region

End Class
