''' <summary>
''' The side pane of the chart window that shows the details text of a chart run: a caption and a
''' rich text box.
''' </summary>
Public Interface IDetailsTextPane
    ReadOnly Property MyLabel As Label
    ReadOnly Property MyRTB As RichTextBox
End Interface
