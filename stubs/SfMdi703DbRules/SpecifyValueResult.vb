' Stand-in for SfMdi703DbRules.SpecifyValueResult, PickDateTimeResult and
' SelectIntegerFromRangeResult, the maker's rules library (not available): the outcome of the
' value dialogs (DateTimePickerForm, SelectIntegerFromRangeForm).
Public Class SpecifyValueResult
    ''' <summary>
    ''' Success is the same status as Okay: a value was specified.
    ''' </summary>
    Public Enum StatusCode
        Okay
        Success = Okay
        Cancelled
    End Enum

    Private ReadOnly m_eStatus As StatusCode

    Protected Sub New(ByVal eStatus As StatusCode)
        m_eStatus = eStatus
    End Sub

    Public ReadOnly Property Status As StatusCode
        Get
            Return m_eStatus
        End Get
    End Property
End Class

Public Class PickDateTimeResult
    Inherits SpecifyValueResult

    Private ReadOnly m_dtValue As Date

    Private Sub New(ByVal eStatus As StatusCode, ByVal dtValue As Date)
        MyBase.New(eStatus)
        m_dtValue = dtValue
    End Sub

    Public Shared Function Create(ByVal eStatus As StatusCode, ByVal dtValue As Date) As PickDateTimeResult
        Return New PickDateTimeResult(eStatus, dtValue)
    End Function

    Public ReadOnly Property Value As Date
        Get
            Return m_dtValue
        End Get
    End Property
End Class

Public Class SelectIntegerFromRangeResult
    Inherits SpecifyValueResult

    Private ReadOnly m_iValue As Integer

    Private Sub New(ByVal eStatus As StatusCode, ByVal iValue As Integer)
        MyBase.New(eStatus)
        m_iValue = iValue
    End Sub

    Public Shared Function Create(ByVal eStatus As StatusCode, ByVal iValue As Integer) As SelectIntegerFromRangeResult
        Return New SelectIntegerFromRangeResult(eStatus, iValue)
    End Function

    Public ReadOnly Property Value As Integer
        Get
            Return m_iValue
        End Get
    End Property
End Class
