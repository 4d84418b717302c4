' A text buffer, exposed as SB, that summary builders append their lines into.
Imports System
Imports System.Text

Public Class ChtMachineDaySummaryText
    Public ReadOnly Property SB() As System.Text.StringBuilder
        Get
            Return Me._stringBuilder
        End Get
    End Property
    Private _stringBuilder As New System.Text.StringBuilder
    Public Sub New()

    End Sub
End Class
