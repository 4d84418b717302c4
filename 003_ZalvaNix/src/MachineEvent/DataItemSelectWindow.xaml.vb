' Modal WPF window that lets the user pick one data item from a DataItems list, with a given
' default preselected. When the window loads, it reloads the list, fills its list box and selects
' the entry equal to the default. OK and Cancel only record the choice and hide the window, so the
' caller can still read SelectedDataItem after ShowDialog returns and then close it, as
' DataItems.Choose does.
Option Explicit On

Imports System.Windows

Namespace MachineEvent

    Partial Public Class DataItemSelectWindow

#Region "Private Data"
        Private _isAccepted As Boolean = False
        Private _defaultSelection As DataItem = Nothing
        Private _dataItems As DataItems = Nothing
#End Region

#Region "Constructor/Initialization/Cleanup"
        Private Sub New()
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
        End Sub

        ''' <summary>
        ''' Places the window 25 units right of and below the main window's top-left corner.
        ''' </summary>
        Public Sub New(ByVal mw As MainWindow, _
                       ByVal defaultSelection As DataItem, _
                       ByVal dataItems As DataItems)

            InitializeComponent()
            Me.Left = mw.Left + 25
            Me.Top = mw.Top + 25

            Me.DefaultSelection = defaultSelection
            Me.DataItems = dataItems

        End Sub
#End Region

#Region "Private Properties"
        Private Property DefaultSelection() As DataItem
            Get
                Return _defaultSelection
            End Get
            Set(ByVal value As DataItem)
                _defaultSelection = value
            End Set
        End Property

        Private Property DataItems() As DataItems
            Get
                Return _dataItems
            End Get
            Set(ByVal value As DataItems)
                _dataItems = value
            End Set
        End Property
#End Region

#Region "DataItemSelectWindow Event Handlers"

        ''' <summary>
        ''' Hide rather than Close keeps the window object usable, so SelectedDataItem can be read
        ''' after the modal dialog ends.
        ''' </summary>
        Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.IsAccepted = True
            Me.Hide()
        End Sub

        Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.IsAccepted = False
            Me.Hide()
        End Sub
#End Region

#Region "Public Methods"

        'Returns the selected dataItem, or nothing if not selected
        Public ReadOnly Property SelectedDataItem() As DataItem
            Get
                ' After OK, the list box selection wins and an empty selection falls back to the
                ' default; after Cancel or any other close, the default is returned, so Cancel
                ' keeps the caller's current item.
                If Me.IsAccepted Then

                    SelectedDataItem = TryCast(DataItemListBox.SelectedItem, DataItem)

                    If SelectedDataItem Is Nothing Then

                        Return SelectDefault()

                    Else

                        Return SelectedDataItem

                    End If

                Else

                    Return SelectDefault()

                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the list's own instance that equals DefaultSelection by RecordId, or Nothing
        ''' when there is no default, no list, or the default is absent from the reloaded list.
        ''' </summary>
        Private Function SelectDefault() As DataItem

            If Me.DefaultSelection Is Nothing Then Return Nothing

            If Me.DataItems Is Nothing Then Return Nothing

            For Each item As DataItem In Me.DataItems

                If Me.DefaultSelection.Equals(item) Then Return item

            Next

            SelectDefault = Nothing

            Exit Function

        End Function

#End Region

#Region "Private Methods"

        Private Property IsAccepted() As Boolean
            Get
                Return _isAccepted
            End Get
            Set(ByVal value As Boolean)
                _isAccepted = value
            End Set
        End Property


        Private Sub DataItemSelectWindow_Loaded(ByVal sender As System.Object, _
                                                ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

            Me.DataItemListBox.Focus()

            With (Me.DataItemListBox)

                .Items.Clear()

                If Not (Me.DataItems Is Nothing) Then

                    ' The list is reloaded here, so its items are new instances; preselection
                    ' therefore relies on Equals comparing RecordId rather than object identity.
                    Me.DataItems.Refresh()

                    For Each item As DataItem In Me.DataItems

                        .Items.Add(item)

                        If item.Equals(DefaultSelection) Then .SelectedItem = item

                    Next

                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
