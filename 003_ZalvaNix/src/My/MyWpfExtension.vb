' Provides My.Application, My.Computer, My.User, My.Log and My.Windows for this WPF project,
' compiled only when _MyType is not "Empty". Application casts the running WPF application to this
' project's Application type. The other four hand out objects held by ThreadSafeObjectProvider,
' which keeps one instance per thread. MyWindows gives default Window instances: reading one
' creates the window if needed, and assigning Nothing only drops the reference.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider creates its object on the first GetInstance call on a thread and returns
        ''' that same object to later calls on that thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.ZalvaNix.Application
            Get
                ' Throws InvalidCastException if the running WPF application is not a
                ' ZalvaNix.Application.
                Return CType(Global.System.Windows.Application.Current, Global.ZalvaNix.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF forms in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' The MyGroupCollection attribute has Visual Basic supply one property per Window type in
        ''' the project. That property calls Create__Instance__ when read and Dispose__Instance__
        ''' when assigned.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Returns the stored window if there is one; otherwise it constructs a new one.
            ''' s_WindowBeingCreated records the types being constructed. If Window1's constructor
            ''' reads My.Windows.Window1, the instance is still Nothing and the key is present, so
            ''' the call throws instead of recursing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of WindowType As {New, Global.System.Windows.Window})(ByVal instance As WindowType) As WindowType
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(WindowType)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' Created lazily, because a thread-static field starts as Nothing on each
                        ' thread and an initializer would only run once.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    s_WindowBeingCreated.Add(GetType(WindowType), Nothing)
                    Try
                        Return New WindowType()
                    Finally
                        ' The key is removed even when the window constructor throws, so a later
                        ' attempt for that type is not wrongly blocked.
                        s_WindowBeingCreated.Remove(GetType(WindowType))
                    End Try
                Else
                    Return instance
                End If
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of WindowType As Global.System.Windows.Window)(ByRef instance As WindowType)
                ' Only clears the stored reference; the window is not closed here, and the next
                ' read creates a fresh instance.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Thread-static, so windows built at the same time on different threads do not see
            ''' each other's in-progress types.
            ''' </summary>
            <Global.System.ThreadStaticAttribute()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

        End Class


    End Module
End Namespace

#End If
