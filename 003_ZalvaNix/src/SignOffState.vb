''' <summary>
''' Gives the sign-off states their integer codes: 0 unapproved, 1 approved.
''' </summary>
Public Class SignOffState
    Public Enum StandardIdEnum
        Unapproved = 0
        Approved = 1
    End Enum

End Class
