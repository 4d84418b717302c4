Imports System.Windows.Controls

''' <summary>
''' The history list's columns and rows kept for one machine tool and data item, so that coming back
''' to the pair shows them again.
''' </summary>
Public Class HistoryListViewData
    Private _key As String = ""
    Private _view As ViewBase = Nothing
    Private _items As New List(Of Object)

    Private Sub New(ByVal key As String)
        _key = key
    End Sub

    ''' <summary>
    ''' Nothing when either the machine tool or the data item is Nothing.
    ''' </summary>
    Public Shared Function Create(ByVal mt As MachineTool, ByVal di As MachineEvent.DataItem) As HistoryListViewData
        If mt Is Nothing OrElse di Is Nothing Then Return Nothing
        Return New HistoryListViewData(Key(mt, di))
    End Function

    ''' <summary>
    ''' For example machine tool 3 and data item 12 give "M:3:D:12".
    ''' </summary>
    Public Shared Function Key(ByVal mt As MachineTool, ByVal di As MachineEvent.DataItem) As String
        Return String.Format("M:{0}:D:{1}", mt.Id, di.Id)
    End Function

    Public Function Key() As String
        Return _key
    End Function

    ''' <summary>
    ''' Keeps the list's view and a copy of its rows.
    ''' </summary>
    Public Sub Store(ByVal lv As ListView)
        _view = lv.View
        _items.Clear()
        For Each item As Object In lv.Items
            _items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Puts the kept view and rows back into the list.
    ''' </summary>
    Public Sub Recover(ByVal lv As ListView)
        lv.View = _view
        lv.Items.Clear()
        For Each item As Object In _items
            lv.Items.Add(item)
        Next
    End Sub
End Class
