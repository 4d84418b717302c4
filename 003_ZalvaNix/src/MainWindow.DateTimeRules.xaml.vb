' Supplies the window's date-and-time rule choices as a shared list, built on first use, that
' holds one DateTimeRule per RuleId value. Callers get rules only through Create and the list only
' through Items, which fills it the first time it is read.
Imports System
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports ZalvaNix.Membership
Imports ZalvaNix.MachineEvent

Partial Public Class MainWindow
    Inherits Window
#Region "DATEANDTIMERULES"
    Private Class DateTimeRule
#Region "RuleId"
        Enum RuleId
            Current
            Specified
        End Enum

        Private _ruleId As RuleId
        Private Sub New()
        End Sub
        Private Sub New(enmId As RuleId)
            Me.Id = enmId
        End Sub

        Public Shared Function Create(ruleId As RuleId) As DateTimeRule
            Return New DateTimeRule(ruleId)
        End Function

        Public Property Id As RuleId
            Get
                Return _ruleId
            End Get
            Private Set(value As RuleId)
                _ruleId = value
            End Set
        End Property
#End Region
        Public Overrides Function ToString() As String
            Select Case Id
                Case RuleId.Current : Return "Current Time"
                Case RuleId.Specified : Return "Specified Time"
                ' Reached only when Id holds a number outside the enum, which Create does not
                ' reject; that number is written into the text.
                Case Else : Return String.Format("Unspecfied Rule {0}", Id)
            End Select
        End Function
    End Class

    Private Class DateTimeRules
        Inherits List(Of DateTimeRule)
        Private Shared _items As DateTimeRules = Nothing
        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared ReadOnly Property Items() As DateTimeRules
            Get
                ' Setup runs on the first read only, and later reads return that same instance, so
                ' any change made to the list is seen by every caller.
                If _items Is Nothing Then Setup()
                Return _items
            End Get
        End Property
        Private Shared Sub Setup()
            _items = New DateTimeRules()
            ' Enum.GetValues returns members in order of their underlying values, so the list
            ' holds Current and then Specified, and any member added to RuleId appears here too.
            For Each value As DateTimeRule.RuleId In [Enum].GetValues(GetType(DateTimeRule.RuleId))
                _items.Add(DateTimeRule.Create(value))
            Next
        End Sub
    End Class
#End Region
End Class
