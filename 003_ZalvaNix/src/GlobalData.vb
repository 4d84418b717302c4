''' <summary>
''' The two objects every part of the client reaches: the running application (configuration,
''' assembly info, not-ready reason) and the shared collections built on first access.
''' </summary>
Public Module GlobalData
    Private _myData As SharedData = Nothing

    Public ReadOnly Property MyRoot() As Application
        Get
            Return CType(System.Windows.Application.Current, Application)
        End Get
    End Property

    Public ReadOnly Property MyData() As SharedData
        Get
            If _myData Is Nothing Then _myData = New SharedData
            Return _myData
        End Get
    End Property
End Module
