' Stand-in for SfMdi703DbRules.DebugCallbackClientInterface, the maker's rules library (not
' available): the callbacks through which the rules library reports to its client program.
''' <summary>
''' Implemented by the client program (ZalvaNix.Application) and handed to DbRulesWrapper.Create.
''' </summary>
Public Interface DebugCallbackClientInterface
    ''' <summary>
    ''' A failure was logged: strMessage is the message, strLogged the line written to the log.
    ''' </summary>
    Sub NotifyError(ByVal strMessage As String, ByVal strLogged As String)

    Sub UpdateInstance(ByVal blnIsChangingConnectionMode As Boolean)

    ''' <summary>
    ''' A database connection of the rules library failed.
    ''' </summary>
    Sub NotifyConnectionFailure()
End Interface
