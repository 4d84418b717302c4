' Starts the WPF application from a configuration file named on the command line, sets up the
' database rules wrapper with the parsed settings, and opens either the main window or an error
' window. Startup calls EvaluateCommandLineArguments, which creates the wrapper with this
' application as its callback client. It then validates the arguments and the configuration and
' calls SetupZenvoRioDLL. On success, a one-second DispatcherTimer repeatedly asks the wrapper to
' update its instance, and the wrapper's notifications are forwarded to the main window. On exit,
' the timer is stopped before the wrapper is disposed.
Imports Sf703ToolsCommon
Imports SfMdi703DbRules
Imports System.Windows.Threading
Imports System.Text

Partial Public Class Application
    Inherits Windows.Application
    Implements DebugCallbackClientInterface


    Public Enum EvaluateCommandLineArgumentsSourceEnum
        DirectExecution
        InvocationFromClientApp
    End Enum
    Public Enum EvaluateCommandLineArgumentsResultEnum
        Failure
        Success
    End Enum

    ''' <summary>
    ''' _NotReadyToRunReason holds the resource text or wrapper message that explains why startup
    ''' stopped.
    ''' </summary>
    Private _isReadyToRun As Boolean = False
    Private _NotReadyToRunReason As String = ""


    Private _configuration As AppConfiguration = Nothing
    Private _isTestMode As Boolean = False
    Private _dbRulesWrapper As DbRulesWrapper = Nothing

    ''' <summary>
    ''' WithEvents lets _dispatcherTimer_Tick handle Tick. The timer is created stopped and starts
    ''' only after a successful setup.
    ''' </summary>
    Private WithEvents _dispatcherTimer As New DispatcherTimer

#Region "Rules Initialization"

    ''' <summary>
    ''' Each argument is lowercased before this comparison, so /TEST and /Test also turn on test
    ''' mode.
    ''' </summary>
    Const _strcTestMode As String = "/test"

    Public Sub New()
        MyBase.New()

    End Sub

    Public Property IsReadyToRun As Boolean
        Get
            Return _isReadyToRun
        End Get
        Private Set(value As Boolean)
            _isReadyToRun = value
        End Set
    End Property

    Public ReadOnly Property DbRulesWrapper() As DbRulesWrapper
        Get
            Return _dbRulesWrapper
        End Get
    End Property

    Private Sub InitializeDbRulesWrapper(oClient As DebugCallbackClientInterface)
        ' The wrapper is created only once. Later calls keep the existing one, so
        ' EvaluateCommandLineArguments can run more than once without replacing it.
        If _dbRulesWrapper Is Nothing Then
            _dbRulesWrapper = DbRulesWrapper.Create(oClient)
        End If
    End Sub

    Private Sub CleanupRulesWrapper()
        Try
            ' Disposal errors are shown to the user rather than thrown, so exit still completes.
            ' The field is cleared only after Dispose returns.
            If (_dbRulesWrapper IsNot Nothing) Then
                _dbRulesWrapper.Dispose()
                _dbRulesWrapper = Nothing
            End If
        Catch ex As Exception
            MsgBox("Problem cleaning up rules wrapper: " & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub Application_Exit(sender As System.Object, e As System.Windows.ExitEventArgs) Handles MyBase.Exit
        ' The timer is stopped first so that no tick reaches the wrapper while it is being
        ' disposed.
        CleanupInstanceUpdateTimer()
        CleanupRulesWrapper()
        Debug.Print("Application_Exit")
    End Sub

    Private Sub Application_Startup(sender As System.Object, e As System.Windows.StartupEventArgs) Handles MyBase.Startup
        Try
            EvaluateCommandLineArguments(e.Args, EvaluateCommandLineArgumentsSourceEnum.DirectExecution)
        Catch ex As Exception
            ' Builds one message from the exception text plus each non-null entry of ex.Data,
            ' numbered from 1 and separated by tabs, for example "1.<tab>Key<tab>= Value".
            Dim sb As New StringBuilder
            sb.AppendFormat("Startup failed: {0}", ex.Message)
            sb.AppendLine()
            Dim n = 0
            For Each key In ex.Data.Keys
                Dim oValue = ex.Data(key)
                If oValue IsNot Nothing Then
                    n += 1
                    sb.AppendFormat("{0}." & vbTab & "{1}" & vbTab & "= {2}", n, key.ToString, oValue.ToString)
                    sb.AppendLine()
                End If
            Next
            MsgBox(sb.ToString, MsgBoxStyle.OkOnly, "Error during startup")
        End Try
    End Sub

    Public Function EvaluateCommandLineArguments(args() As String, enmSource As EvaluateCommandLineArgumentsSourceEnum) As EvaluateCommandLineArgumentsResultEnum
        ' The wrapper must exist before validation, because parsing the configuration calls
        ' My.Application.DbRulesWrapper to convert the mode entries.
        InitializeDbRulesWrapper(Me)
        Dim enmResult As EvaluateCommandLineArgumentsResultEnum = EvaluateCommandLineArgumentsResultEnum.Failure

        ' Validation also loads Configuration, which the setup call below reads.
        IsReadyToRun = ValidateCommandLineArguments(args)
        If IsReadyToRun Then
            Dim dbRulesWrapper2 = DbRulesWrapper
            Dim configuration2 = Configuration
            If (dbRulesWrapper2 Is Nothing) Then
                Dim wndError As New ErrorWindow
                wndError.Show()
            Else
                Dim strError As String = ""
                ' Passes the login name and logging switches from the configuration along with the
                ' test-mode flag. strError holds the text that is stored as NotReadyToRunReason
                ' when the result is not Ok.
                Select Case dbRulesWrapper2.SetupZenvoRioDLL(MyRulesClientInfo(),
                                                                 configuration2.LoginName,
                                                              False,
                                                              _isTestMode,
                                                              configuration2.CCILogEnabled,
                                                              configuration2.FioLogEnabled,
                                                              False,
                                                              configuration2.ObjectLogEnabled,
                                                              configuration2.InstanceLogEnabled,
                                                              configuration2.SemLogEnabled,
                                                              configuration2.HelperLogEnabled,
                                                              configuration2.DragLogEnabled,
                                                              configuration2.DaysToKeepLogs,
                                                              configuration2.DbLogEnabled,
                                                              configuration2.DbConnectionMode,
                                                              configuration2.TestDbConnectionMode,
                                                              configuration2.DbLogCallstackMode,
                                                              strError,
                                                              False)
                    Case DbRulesWrapper.SetupZenvoRioDLLResult.Ok
                        Dim wndMain As MainWindow = New MainWindow()
                        wndMain.Show()
                        ' The instance-update timer starts only on this success path, so nothing
                        ' polls the wrapper after a failed setup.
                        SetupInstanceUpdateTimer()
                        enmResult = EvaluateCommandLineArgumentsResultEnum.Success
                    Case Else
                        'most often bad (or expired) login name
                        Dim wndError As New ErrorWindow
                        NotReadyToRunReason = strError
                        wndError.Show()
                End Select
            End If
        Else
            Dim wndError As New ErrorWindow
            wndError.Show()
        End If
        ' WPF makes the first window created the MainWindow, so after a failure this reports
        ' ErrorWindow rather than Nothing.
        If MainWindow Is Nothing Then
            Debug.Print("Failed to set main window")
        Else
            Debug.Print("Main window type = " & MainWindow.GetType().Name)
        End If
        Return enmResult
    End Function

    Private Function MyRulesClientInfo() As RulesClientInfo
        Return New RulesClientInfo
    End Function

    Private Function ValidateCommandLineArguments(args() As String) As Boolean
        'evaluate command-line arguments
        Dim blnParameterFound = False
        Dim strConfigurationFile As String = ""

        ' The first non-flag argument that names an existing file is used, and a name that does
        ' not exist is replaced by the next candidate. For example, with only cfg.xml present,
        ' "old.xml /test cfg.xml" loads cfg.xml in test mode.
        For Each par As String In args
            Select Case par.ToLower
                Case _strcTestMode
                    IsTestMode = True
                Case Else
                    If Not blnParameterFound Then
                        strConfigurationFile = par
                        blnParameterFound = My.Computer.FileSystem.FileExists(par)
                    End If
            End Select
        Next
        ' Unless test mode is on, the file is deleted after it is read. Deletion waits until all
        ' arguments are read, so /test may appear before or after the file name. A failed delete
        ' is only logged.
        If blnParameterFound Then
            Configuration = New AppConfiguration(strConfigurationFile)
            If Not IsTestMode Then
                Try
                    FileSystem.Kill(strConfigurationFile)
                Catch ex As Exception
                    Debug.Print("Ignoring failure to delete a file")
                End Try
            End If
        End If

        ' The checks run in this order, so the reason names the first problem found: no file, then
        ' missing required entries, then a Version other than the required one.
        If (Configuration Is Nothing) Then
            NotReadyToRunReason = My.Resources.NotReadyToRunMissingConfigurationFile
        ElseIf Not Configuration.IsValid Then
            NotReadyToRunReason = My.Resources.NotReadyToRunInvalidConfigurationFile
        ElseIf Not Configuration.IsVersionValid Then
            ' The arguments are the title, the running version, then the file's
            ' ZenvoRioVersion and Version.
            NotReadyToRunReason = String.Format(My.Resources.NotReadyToRunConfigurationFileInvalidVersion, Info.Title, VersionToString, Configuration.ZenvoRioVersion, Configuration.Version)
        Else
            Return True
        End If
        Return False
    End Function

    Private Function VersionToString() As String
        Dim ver As Version = Info.Version
        Return String.Format("{0}.{1}.{2}", ver.Major, ver.Minor, ver.Build)
    End Function

    Public Property NotReadyToRunReason As String
        Get
            Return _NotReadyToRunReason
        End Get
        Private Set(value As String)
            _NotReadyToRunReason = value
        End Set
    End Property

    Public Property Configuration As AppConfiguration
        Get
            Return _configuration
        End Get
        Private Set(value As AppConfiguration)
            _configuration = value
            Utility.DbConfig = value   'allow various SF Tools Utility methods to have access to config info
        End Set
    End Property

    Public Property IsTestMode As Boolean
        Get
            Return _isTestMode
        End Get
        Private Set(value As Boolean)
            _isTestMode = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Receive notification of a connection failure from a Sem
    ''' (where the Sem has not loaded data successfully.
    ''' </summary>
    Public Sub NotifyConnectionFailure() _
    Implements DebugCallbackClientInterface.NotifyConnectionFailure
        ' TryCast yields Nothing when the main window is an ErrorWindow or absent, and the
        ' notification is then dropped.
        Dim wndMain As MainWindow = TryCast(MainWindow, MainWindow)
        If wndMain IsNot Nothing Then
            wndMain.NotifyConnectionFailure()
        End If

    End Sub

    Public Sub NotifyError(strMessage As String, strLogged As String) _
    Implements DebugCallbackClientInterface.NotifyError
        Dim wndMain As MainWindow = TryCast(MainWindow, MainWindow)
        If wndMain IsNot Nothing Then
            wndMain.NotifyError(strMessage, strLogged)
        End If
    End Sub

    Public Sub UpdateInstance(blnIsChangingConnectionMode As Boolean) _
    Implements DebugCallbackClientInterface.UpdateInstance
        ' Each timer tick calls this with False. It does nothing once the wrapper field has been
        ' cleared on exit.
        If (DbRulesWrapper IsNot Nothing) Then
            DbRulesWrapper.UpdateInstance(blnIsChangingConnectionMode)
        End If

    End Sub

    Private Sub SetupInstanceUpdateTimer()
        ' TimeSpan(0, 0, 1) is one second. Ticks are raised through the dispatcher of the thread
        ' that created the timer.
        _dispatcherTimer.Interval = New TimeSpan(0, 0, 1)
        _dispatcherTimer.Start()
    End Sub

    Private Sub CleanupInstanceUpdateTimer()
        _dispatcherTimer.Stop()
    End Sub

    Private Sub _dispatcherTimer_Tick(sender As Object, e As EventArgs) Handles _dispatcherTimer.Tick
        UpdateInstance(False)
    End Sub

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo for the executing assembly on each read. VersionToString
            ' and the version error message read its title and version.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
