Namespace My
    ''' <summary>
    ''' Lets callers write My.Application and the other members without naming the module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out one instance per thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' The User object comes from its own per-thread provider, so a worker thread gets a
        ''' separate User object from the one the UI thread gets.
        ''' </summary>
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Nothing is cached here: each read casts Application.Current afresh, so it always
        ''' reflects what WPF currently holds.
        ''' </summary>
        Friend ReadOnly Property Application() As Global.AD9546.Application
            Get
                ' Throws if the running Application is not the AD9546 application type.
                Return CType(Global.System.Windows.Application.Current, Global.AD9546.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' The first read on a thread creates the Computer object, and later reads on that
                ' thread return the same one.
                Return s_Computer.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Each thread gets its own MyWindows, so window instances stored on it are not
                ' shared across threads.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' The MyGroupCollection attribute has the compiler add one property per Window type in the
        ''' project. Its getter passes the stored field to Create__Instance__, and its setter passes
        ''' the field to Dispose__Instance__.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Thread-static, so each thread keeps its own table of window types.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Instance is the stored field for window type T. While T's constructor runs, T stays
            ''' marked in this thread's table. If that constructor reads its own My.Windows
            ''' property, the nested call finds the mark and throws instead of recursing without
            ''' end.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Throws rather than constructing T when this thread's table already holds
                        ' T.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) = True Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' Thread-static fields start as Nothing on every thread, so each thread
                        ' builds its table on its first window creation.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Entries nest. If window A's constructor reads window B, the table holds A,
                    ' then A and B. When B finishes, B is removed and A remains.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' A window is built only when none is held, so later reads return the same
                    ' instance.
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the mark even when the constructor throws, so a failed
                        ' construction does not make later reads fail with the re-entry error.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            ''' <summary>
            ''' ByRef lets the assignment reach the caller's stored field. The window itself is not
            ''' closed; only the reference is dropped.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Clearing the reference makes the next access create a new window.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides only forward to Object. Marking them Never hides them from
            ''' IntelliSense, so the member list shows just the window properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' The hidden overload returns MyWindows' own type, the same value Object.GetType
                ' would give.
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function
        End Class
    End Module
End Namespace
