' Stand-in for SfMdi703DbRules.DbRulesWrapper, the maker's rules library (not available). It
' signs the client's user in by login name, keeps that user's profile, writes the client's log
' messages and reports failures back through DebugCallbackClientInterface. It opens no database
' connection of its own (ZalvaNix reaches its databases through Sf703ToolsCommon), so the log and
' connection settings handed to SetupZenvoRioDLL are taken but not acted on.
''' <summary>
''' One wrapper per client program: Create, then SetupZenvoRioDLL, then UpdateInstance about once
''' a second, then Dispose.
''' </summary>
Public Class DbRulesWrapper
    Implements IDisposable

    Public Enum SetupZenvoRioDLLResult
        Ok
        LoginFailure
    End Enum

    ' Nothing names the members of the three mode enums, and the stand-in opens no connection, so
    ' each has only its default. A configuration value that is no member (by name, case ignored,
    ' or by number) parses as that default.
    Public Enum ClientDbConnectionModeIdEnum
        [Default]
    End Enum

    Public Enum ClientTestDbConnectionModeIdEnum
        [Default]
    End Enum

    Public Enum ClientDbLogCallstackModeIdEnum
        None
    End Enum

    Public Enum EMessageLevel
        Debug
        Failure
        ReturnStatus
    End Enum

    ''' <summary>
    ''' Column data types of the rules library's settings tables.
    ''' </summary>
    Public Enum EDbDataTypeEnum
        cciDT_ReasonableString
        cciDT_AutoInc
        cciDT_LongInt
        cciDT_YesNo
        cciDT_Date
    End Enum

    Private Const m_strcProfileFolderName As String = "SfMdi703DbRules"

    Private m_oClient As DebugCallbackClientInterface
    Private m_oUserProfile As UserProfile = Nothing

    Private Sub New(ByVal oClient As DebugCallbackClientInterface)
        m_oClient = oClient
    End Sub

    Public Shared Function Create(ByVal oClient As DebugCallbackClientInterface) As DbRulesWrapper
        Return New DbRulesWrapper(oClient)
    End Function

    ''' <summary>
    ''' Signs the user in: a login name that is empty (or only spaces) fails with the reason in
    ''' strError; any other name is signed in and its profile is opened. blnOption1 to blnOption3
    ''' are taken as given (ZalvaNix passes False); the stand-in does not use them.
    ''' </summary>
    Public Function SetupZenvoRioDLL(ByVal oClientInfo As RulesClientInfo, ByVal strLoginName As String,
                                     ByVal blnOption1 As Boolean, ByVal blnIsTestMode As Boolean,
                                     ByVal blnCCILogEnabled As Boolean, ByVal blnFioLogEnabled As Boolean,
                                     ByVal blnOption2 As Boolean, ByVal blnObjectLogEnabled As Boolean,
                                     ByVal blnInstanceLogEnabled As Boolean, ByVal blnSemLogEnabled As Boolean,
                                     ByVal blnHelperLogEnabled As Boolean, ByVal blnDragLogEnabled As Boolean,
                                     ByVal iDaysToKeepLogs As Int32, ByVal blnDbLogEnabled As Boolean,
                                     ByVal eDbConnectionMode As ClientDbConnectionModeIdEnum,
                                     ByVal eTestDbConnectionMode As ClientTestDbConnectionModeIdEnum,
                                     ByVal eDbLogCallstackMode As ClientDbLogCallstackModeIdEnum,
                                     ByRef strError As String, ByVal blnOption3 As Boolean) As SetupZenvoRioDLLResult
        Dim strLogin As String = If(strLoginName, "").Trim
        If strLogin.Length = 0 Then
            strError = "No login name was given, so no user could be signed in."
            Return SetupZenvoRioDLLResult.LoginFailure
        End If
        Dim strFileName As String = String.Join("_", strLogin.Split(Path.GetInvalidFileNameChars())) & ".profile.xml"
        m_oUserProfile = New UserProfile(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                                      m_strcProfileFolderName, oClientInfo.ApplicationName, strFileName))
        strError = ""
        Return SetupZenvoRioDLLResult.Ok
    End Function

    ''' <summary>
    ''' The signed-in user's profile; Nothing until SetupZenvoRioDLL has signed a user in.
    ''' </summary>
    Public ReadOnly Property UserProfile As UserProfile
        Get
            Return m_oUserProfile
        End Get
    End Property

    ''' <summary>
    ''' The periodic update: writes the profile's changed entries. A failure to write is logged
    ''' and so reported to the client.
    ''' </summary>
    Public Sub UpdateInstance(ByVal blnIsChangingConnectionMode As Boolean)
        If m_oUserProfile Is Nothing Then Exit Sub
        Try
            m_oUserProfile.Save()
        Catch ex As Exception
            LogMessage(String.Format("Cannot save the user profile '{0}': {1}", m_oUserProfile.GetStorageLocationDescription, ex.Message), EMessageLevel.Failure)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the message to the trace log; a Failure is also reported to the client.
    ''' </summary>
    Public Sub LogMessage(ByVal strMessage As String, ByVal eLevel As EMessageLevel)
        Dim strLogged As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", Date.Now, eLevel, strMessage)
        Trace.WriteLine(strLogged)
        If eLevel = EMessageLevel.Failure AndAlso m_oClient IsNot Nothing Then
            m_oClient.NotifyError(strMessage, strLogged)
        End If
    End Sub

    Public Function ParseDbConnectionMode(ByVal strValue As String) As ClientDbConnectionModeIdEnum
        Return ParseMode(strValue, ClientDbConnectionModeIdEnum.Default)
    End Function

    Public Function ParseTestDbConnectionMode(ByVal strValue As String) As ClientTestDbConnectionModeIdEnum
        Return ParseMode(strValue, ClientTestDbConnectionModeIdEnum.Default)
    End Function

    Public Function ParseDbLogCallstackMode(ByVal strValue As String) As ClientDbLogCallstackModeIdEnum
        Return ParseMode(strValue, ClientDbLogCallstackModeIdEnum.None)
    End Function

    Private Shared Function ParseMode(Of T As Structure)(ByVal strValue As String, ByVal eDefault As T) As T
        Dim eValue As T = Nothing
        If [Enum].TryParse(If(strValue, "").Trim, True, eValue) AndAlso [Enum].IsDefined(GetType(T), eValue) Then Return eValue
        Return eDefault
    End Function

    ''' <summary>
    ''' Writes the profile's last changes; the client is not called any more.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_oUserProfile IsNot Nothing Then m_oUserProfile.Save()
        m_oClient = Nothing
    End Sub
End Class
