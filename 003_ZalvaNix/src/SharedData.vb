' SharedData holds application-wide objects that its getters create on first access and cache in
' private fields, so later reads return the same instance. Users is refreshed when first created.
' ActiveUser looks up the configured user id once and keeps the result, even when that result is
' Nothing. NextSequenceNumber keeps the last timestamp and a counter between calls, so events
' sharing a millisecond get distinct numbers. The folder methods create the Status and MdiData
' directories under the configured data path. The picker methods wrap modal forms so that missing
' rules or a form error still return an Okay result.
Imports System.Windows
Imports ZalvaNix.MachineEvent
Imports SfMdi703DbRules

Public Class SharedData
    Private _appConfiguration As AppConfiguration = Nothing
    Private _dataItems As DataItems = Nothing
    Private _dncFiles As DncFiles = Nothing
    Private _machineTools As MachineTools = Nothing
    Private _sessionLists As SessionLists = Nothing
    Private _stateLists As StateLists = Nothing
    Private _users As Users = Nothing
    Private _sfConfiguration As ZenvoRio.Configuration = Nothing
    Private _isActiveUserRetrieved As Boolean = False
    Private _activeUser As User = Nothing
    ''' <summary>
    ''' Tick 0 is midnight on 1 January of year 1, so the first NextSequenceNumber call normally
    ''' sees a new timestamp and returns "0".
    ''' </summary>
    Private _previousSequenceNumberTimestamp As DateTime = New DateTime(0)
    Private _sequenceNumber As Integer = 0

    Public ReadOnly Property AppConfiguration() As AppConfiguration
        Get
            ' Read once from GlobalData.MyRoot.Configuration and cached; a later replacement of
            ' that object is not picked up here.
            If _appConfiguration Is Nothing Then _appConfiguration = GlobalData.MyRoot.Configuration
            Return _appConfiguration
        End Get
    End Property

    Public ReadOnly Property DataItems() As MachineEvent.DataItems
        Get
            If _dataItems Is Nothing Then _dataItems = MachineEvent.DataItems.Create()
            Return _dataItems
        End Get
    End Property

    Public ReadOnly Property DncFiles() As DncFiles
        Get
            If _dncFiles Is Nothing Then _dncFiles = DncFiles.Create()
            Return _dncFiles
        End Get
    End Property

    Public ReadOnly Property MachineTools() As MachineTools
        Get
            If _machineTools Is Nothing Then _machineTools = MachineTools.Create()
            Return _machineTools
        End Get
    End Property

    Private _picklists As MachineEvent.Picklists

    Public ReadOnly Property Picklists() As MachineEvent.Picklists
        Get
            If _picklists Is Nothing Then
                _picklists = MachineEvent.Picklists.Create()
            End If
            Return _picklists
        End Get
    End Property

    Public ReadOnly Property SessionLists() As MachineEvent.SessionLists
        Get
            If _sessionLists Is Nothing Then _sessionLists = MachineEvent.SessionLists.Create()
            Return _sessionLists
        End Get
    End Property

    Private _sessionValues As MachineEvent.SessionValues

    Public ReadOnly Property SessionValues() As MachineEvent.SessionValues
        Get
            If _sessionValues Is Nothing Then
                _sessionValues = MachineEvent.SessionValues.Create(Nothing)
            End If
            Return _sessionValues
        End Get
    End Property

    Public ReadOnly Property StateLists() As MachineEvent.StateLists
        Get
            If (_stateLists Is Nothing) Then _stateLists = MachineEvent.StateLists.Create()
            Return _stateLists
        End Get
    End Property

    Private _stateValues As MachineEvent.StateValues

    Public ReadOnly Property StateValues() As MachineEvent.StateValues
        Get
            ' Created with Nothing as owner, so StateValues.Refresh clears this instance and loads
            ' no rows.
            If (_stateValues Is Nothing) Then _stateValues = MachineEvent.StateValues.Create(Nothing)
            Return _stateValues
        End Get
    End Property

    Public ReadOnly Property Users() As Users
        Get
            If _users Is Nothing Then
                _users = Users.Create()
                ' Refreshed only on creation; later reads return the cached list unless a caller
                ' refreshes it, as ActiveUser does.
                _users.Refresh()
            End If
            Return _users
        End Get
    End Property

    Public ReadOnly Property SfConfiguration() As ZenvoRio.Configuration
        Get
            If _sfConfiguration Is Nothing Then _sfConfiguration = ZenvoRio.Configuration.Create()
            Return _sfConfiguration
        End Get
    End Property

    Public ReadOnly Property ActiveUser() As User
        Get
            ' The flag is set before the lookup, so a failed lookup is not retried and ActiveUser
            ' keeps returning Nothing afterward.
            If Not IsActiveUserRetrieved Then
                IsActiveUserRetrieved = True
                Users.Refresh()
                Try
                    _activeUser = Users.ById(AppConfiguration.UserId)
                Catch ex As Exception
                    MessageBox.Show("cannot find active user information")
                End Try
            End If
            Return _activeUser
        End Get
    End Property

    Private Property IsActiveUserRetrieved() As Boolean
        Get
            Return _isActiveUserRetrieved
        End Get
        Set(ByVal value As Boolean)
            _isActiveUserRetrieved = value
        End Set
    End Property

    Private Property PreviousSequenceNumberTimestamp() As DateTime
        Get
            Return _previousSequenceNumberTimestamp
        End Get
        Set(ByVal value As DateTime)
            _previousSequenceNumberTimestamp = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "0" for the first call with a given millisecond and counts up while calls repeat it.
    ''' For example, 10:00:00.123, 10:00:00.123 and 10:00:00.124 give "0", "1" and "0". Only the
    ''' last timestamp is remembered, so going back to an earlier one restarts at 0.
    ''' </summary>
    Public Function NextSequenceNumber(ByVal timestamp As DateTime) As String
        Dim previousDateTime As System.DateTime = PreviousSequenceNumberTimestamp
        Dim isNewTimestamp As Boolean = False

        ' Comparing fields only down to Millisecond ignores sub-millisecond ticks, so two
        ' timestamps within the same millisecond count as equal.
        If previousDateTime.Date <> timestamp.Date OrElse _
                previousDateTime.Hour <> timestamp.Hour OrElse _
                previousDateTime.Minute <> timestamp.Minute OrElse _
                previousDateTime.Second <> timestamp.Second OrElse _
                previousDateTime.Millisecond <> timestamp.Millisecond _
                Then isNewTimestamp = True

        If isNewTimestamp Then
            SequenceNumber = 0
            PreviousSequenceNumberTimestamp = timestamp
        Else
            ' Stops at Int32.MaxValue instead of overflowing, so further calls in that millisecond
            ' repeat the maximum.
            If SequenceNumber < Int32.MaxValue Then SequenceNumber += 1
        End If

        Return _sequenceNumber.ToString
    End Function

    Private Property SequenceNumber() As Integer
        Get
            Return _sequenceNumber
        End Get
        Set(ByVal value As Integer)
            _sequenceNumber = value
        End Set
    End Property

    Private Const StatusSubfolderName As String = "Status"

    ''' <summary>
    ''' Creates the folder when it is missing, so callers can write into the returned path. A
    ''' creation failure is rethrown as an ApplicationException carrying the path and the original
    ''' error.
    ''' </summary>
    Public Function StatusFolderName() As String
        Dim statusPathName As String = My.Computer.FileSystem.CombinePath(AppConfiguration.DatabaseDataPath, StatusSubfolderName)
        With My.Computer.FileSystem
            If Not .DirectoryExists(statusPathName) Then
                Try
                    .CreateDirectory(statusPathName)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format("Cannot create status folder '{0}'", statusPathName), ex)
                End Try
            End If
        End With
        Return statusPathName
    End Function

    Private Const MdiDataSubfolderName As String = "MdiData"

    Public Function MdiDataFolderName() As String
        ' Going through StatusFolderName makes sure the Status folder exists before the MdiData
        ' subfolder is checked.
        Dim outputPathName As String = My.Computer.FileSystem.CombinePath(StatusFolderName, MdiDataSubfolderName)
        With My.Computer.FileSystem
            If Not .DirectoryExists(outputPathName) Then
                Try
                    .CreateDirectory(outputPathName)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format("Cannot create data output folder '{0}'", outputPathName), ex)
                End Try
            End If
        End With
        Return outputPathName
    End Function

    Public Function PickDateTime(ByVal r As DateTimePickerForm.PickerRules) As PickDateTimeResult
        ' With no rules, the current time is returned as Okay without showing the form. If the
        ' form throws, its message is shown and the rules' InitialValue comes back, also marked
        ' Okay.
        If r Is Nothing Then Return PickDateTimeResult.Create(SpecifyValueResult.StatusCode.Okay, DateTime.Now)
        Try
            Return DateTimePickerForm.Pick(r)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return PickDateTimeResult.Create(SpecifyValueResult.StatusCode.Okay, r.InitialValue)
    End Function

    Public Function EditBadParts(ByVal r As SelectIntegerFromRangeForm.SelectRules) As SelectIntegerFromRangeResult
        ' Follows PickDateTime: no rules gives Okay with 0, and a form error gives Okay with
        ' InitialValue.
        If r Is Nothing Then Return SelectIntegerFromRangeResult.Create(SpecifyValueResult.StatusCode.Okay, 0)
        Try
            Return SelectIntegerFromRangeForm.SelectInteger(r)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return SelectIntegerFromRangeResult.Create(SpecifyValueResult.StatusCode.Okay, r.InitialValue)
    End Function
End Class
