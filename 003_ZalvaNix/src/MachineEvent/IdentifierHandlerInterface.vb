Namespace MachineEvent
    ''' <summary>
    ''' The list an identifier object is chosen from; it gives the select button its caption and
    ''' tooltip, and Choose shows the list for the button.
    ''' </summary>
    Public Interface IdentifierHandlerInterface
        ReadOnly Property SelectButtonCaption() As String
        ReadOnly Property SelectButtonTooltip() As String
        Function Choose(ByVal mw As MainWindow, ByVal current As IdentifierObjectInterface) As IdentifierObjectInterface
    End Interface
End Namespace
