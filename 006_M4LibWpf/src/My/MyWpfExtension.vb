' Supplies the My namespace members for this WPF library: the current Application, plus Computer,
' User, Log and Windows objects that ThreadSafeObjectProvider creates on first use. MyWindows
' exposes each Window type as a default instance that is created on first read and kept until it
' is set to Nothing. A thread-static table of types being built guards against a window reaching
' its own default instance from its constructor.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' Returns the Application object for the current WPF application
        ''' </summary>
        Friend ReadOnly Property Application() As Application
            Get
                ' Casts Application.Current to this project's Application type, so the result is
                ' Nothing when no WPF application is running.
                Return CType(System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' The provider creates the Computer object on first GetInstance and returns it again on
        ''' later calls.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns application log object.
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Provides access to the windows defined in this application.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' The project's Window types as default instances, created through Create__Instance__
        ''' and cleared through Dispose__Instance__.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Reading creates the window on first access and then returns that same instance until
            ''' it is cleared.
            ''' </summary>
            Public Property MainWindow() As M4LibWpf.MainControls.MainWindow
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set
                    ' Assigning the current value does nothing, any other non-Nothing value
                    ' throws, and Nothing drops the reference so the next read builds a new
                    ' window.
                    If Value Is m_MainWindow Then Return
                    If Value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_MainWindow As M4LibWpf.MainControls.MainWindow

            Public Property MessageDialog() As M4LibWpf.Dialogs.MessageDialog
                Get
                    m_MessageDialog = Create__Instance__(m_MessageDialog)
                    Return m_MessageDialog
                End Get
                Set
                    If Value Is m_MessageDialog Then Return
                    If Value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MessageDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_MessageDialog As M4LibWpf.Dialogs.MessageDialog

            Public Property SplashWindow() As M4LibWpf.Dialogs.SplashWindow
                Get
                    m_SplashWindow = Create__Instance__(m_SplashWindow)
                    Return m_SplashWindow
                End Get
                Set
                    If Value Is m_SplashWindow Then Return
                    If Value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_SplashWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_SplashWindow As M4LibWpf.Dialogs.SplashWindow

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' Example: if the MainWindow constructor reads My.Windows.MainWindow, m_MainWindow
                ' is still Nothing and its type is already in the table, so this throws instead of
                ' recursing into another constructor call.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    End If
                    ' Created on first use per thread.
                    If s_WindowBeingCreated Is Nothing Then s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T
                    Finally
                        ' Removal in Finally means a constructor that throws does not block later
                        ' attempts to create that type.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try

                Else
                    Return instance

                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only the reference is cleared; the window itself is neither closed nor disposed
                ' here.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Thread-static, so each thread tracks only the windows it is constructing itself.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
        End Class
    End Module
End Namespace
