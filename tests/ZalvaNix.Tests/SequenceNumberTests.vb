Imports ZalvaNix

Public Class SequenceNumberTests
    ''' <summary>
    ''' Output records that share a timestamp to the millisecond are numbered 0, 1, ...; ticks below
    ''' a millisecond count as the same timestamp.
    ''' </summary>
    <Fact>
    Public Sub NumbersCountUpWithinOneMillisecondAndRestartAfterIt()
        Dim data As New SharedData
        Dim t As New DateTime(2026, 12, 7, 10, 0, 0, 123)
        Assert.Equal("0", data.NextSequenceNumber(t))
        Assert.Equal("1", data.NextSequenceNumber(t.AddTicks(5)))
        Assert.Equal("0", data.NextSequenceNumber(t.AddMilliseconds(1)))
    End Sub
End Class
