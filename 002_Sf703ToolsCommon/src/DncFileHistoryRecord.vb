Imports System.Data.OleDb
Imports System.Text.RegularExpressions

''' <summary>
''' One row of the LogDncFiles history table: an action of a DNC file transfer of one machine.
''' The rows of one transfer share its FileTransferId; Serial orders them.
''' </summary>
Public Class DncFileHistoryRecord
    Inherits ChtDataRecord

    ''' <summary>
    ''' The column names of LogDncFiles.
    ''' </summary>
    Public Enum EDbFields
        Serial
        MachineId
        Action
        DateTimeStamp
        FileTransferCreateTime
        FileTransferId
        DncFileName
        DncFileVersion
    End Enum

    ''' <summary>
    ''' The Action numbers. Downloads and their queue use 5, 15, 61 to 66, 69, 72 and 73, uploads
    ''' 11, 14, 67, 68, 70, 71 and 74, and 75 to 79 belong to both (DncFileHistoryRecords selects
    ''' them by these ranges). A download starts with 5 and ends with 15; an upload is signaled
    ''' with 11 and ends with 14.
    ''' </summary>
    Public Enum EActionId
        DownloadStartReceiving = 5
        UploadEndSignaledNotCancelled = 11
        UploadEndSuccessful = 14
        DownloadEndSuccessful = 15
        SelectProgramFile = 61
        DownloadEndNotCompleted = 62
        QueueSuccessful = 63
        QueueAlreadyQueued = 64
        QueueBusy = 65
        QueueNotInDrip = 66
        UploadCancelSentAppNormal = 67
        UploadCancelSentAppAbnormal = 68
        QueueExceedMemory = 69
        UploadCancelSentReadyStateChange = 70
        UploadCancelledReadyStateChange = 71
        QueueExceedSpace = 72
        QueueExceedMd5 = 73
        UploadCancelledSignaled = 74
        QueueOther = 75
        UploadEndDurationExceeded = 76
        UploadEndDurationOutOfRange = 77
        UploadEndSignaledOutOfRange = 78
    End Enum

    Private Sub New()
    End Sub

#Region "Properties"
    Private m_intSerialPosition As Integer
    Public Property SerialPosition As Integer
        Get
            Return m_intSerialPosition
        End Get
        Private Set(value As Integer)
            m_intSerialPosition = value
        End Set
    End Property

    Private m_enmActionId As EActionId
    Public Property ActionId As EActionId
        Get
            Return m_enmActionId
        End Get
        Private Set(value As EActionId)
            m_enmActionId = value
        End Set
    End Property

    ''' <summary>
    ''' The action in words: QueueExceedMd5 gives "Queue Exceed Md5"; an unknown number gives
    ''' "Action n".
    ''' </summary>
    Public ReadOnly Property ActionName As String
        Get
            If [Enum].IsDefined(GetType(EActionId), ActionId) Then
                Return Regex.Replace(ActionId.ToString, "(?<=[a-z0-9])(?=[A-Z])", " ")
            Else
                Return "Action " & CInt(ActionId).ToString
            End If
        End Get
    End Property

    Private m_dtmDateTimeStamp As Date
    Public Property DateTimeStamp As Date
        Get
            Return m_dtmDateTimeStamp
        End Get
        Private Set(value As Date)
            m_dtmDateTimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' The FileTransferCreateTime column, when the row has one.
    ''' </summary>
    Private m_dtmFileTransferStartTime As Date
    Private m_blnHasFileTransferStartTime As Boolean
    Public Property FileTransferStartTime As Date
        Get
            Return m_dtmFileTransferStartTime
        End Get
        Private Set(value As Date)
            m_dtmFileTransferStartTime = value
            m_blnHasFileTransferStartTime = True
        End Set
    End Property

    Public ReadOnly Property HasFileTransferStartTime As Boolean
        Get
            Return m_blnHasFileTransferStartTime
        End Get
    End Property

    Private m_strFileTransferId As String = ""
    Public Property FileTransferId As String
        Get
            Return m_strFileTransferId
        End Get
        Private Set(value As String)
            m_strFileTransferId = value.Trim
        End Set
    End Property

    Private m_strDncFileName As String = ""
    Public Property DncFileName As String
        Get
            Return m_strDncFileName
        End Get
        Private Set(value As String)
            m_strDncFileName = value.Trim
        End Set
    End Property

    Private m_strDncFileVersion As String = ""
    Public Property DncFileVersion As String
        Get
            Return m_strDncFileVersion
        End Get
        Private Set(value As String)
            m_strDncFileVersion = value.Trim
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Reads the reader's current row by column name; null and unknown columns are skipped.
    ''' Returns Nothing for a Nothing reader.
    ''' </summary>
    Public Shared Function ReadFromDataRecord(ByVal d As OleDbDataReader) As DncFileHistoryRecord
        If d Is Nothing Then Return Nothing
        Dim r As New DncFileHistoryRecord
        Dim enmField As EDbFields
        For i As Integer = 0 To d.FieldCount - 1
            If Not d.IsDBNull(i) AndAlso [Enum].TryParse(d.GetName(i), True, enmField) Then
                Select Case enmField
                    Case EDbFields.Serial : r.SerialPosition = d.GetInt32(i)
                    Case EDbFields.Action : r.ActionId = CType(d.GetInt32(i), EActionId)
                    Case EDbFields.DateTimeStamp : r.DateTimeStamp = d.GetDateTime(i)
                    Case EDbFields.FileTransferCreateTime : r.FileTransferStartTime = d.GetDateTime(i)
                    Case EDbFields.FileTransferId : r.FileTransferId = d.GetString(i)
                    Case EDbFields.DncFileName : r.DncFileName = d.GetString(i)
                    Case EDbFields.DncFileVersion : r.DncFileVersion = d.GetString(i)
                End Select
            End If
        Next i
        Return r
    End Function

    ''' <summary>
    ''' The serial number of the row.
    ''' </summary>
    Public Overrides ReadOnly Property Key As String
        Get
            Return SerialPosition.ToString
        End Get
    End Property

    ''' <summary>
    ''' The action, file, version and time, one line each.
    ''' </summary>
    Public Overrides Function FormatForDisplay(ByVal enmFormat As ChtDataRecord.EFormat, ByVal context As ChtDataRecord.FormatContext) As String
        Dim bld As New Text.StringBuilder
        bld.AppendLine(ActionName)
        bld.AppendFormat("DNC File: {0}" & vbCrLf, DncFileName)
        bld.AppendFormat("Version: {0}" & vbCrLf, DncFileVersion)
        bld.AppendFormat("Time: {0}" & vbCrLf, DateTimeStamp)
        Return bld.ToString
    End Function

End Class
