' WPF application entry: on startup it registers a handler for unhandled exceptions on any thread
' and records the running version. When network-deployed, that version comes from the deployment;
' otherwise it comes from the executing assembly. It then hands control to the controller.
' Unhandled exceptions from the dispatcher or the AppDomain are shown, logged and followed by
' saving user data. The app then shuts down with exit code 99, which the Exit handler checks to
' skip a second save.
Imports System.Configuration
Imports System.Deployment.Application
Imports System.Reflection
Imports System.Resources
Imports System.Windows
Imports GALNOTIA.M4App
Imports GALNOTIA.Tools

Public Class Application
    Inherits System.Windows.Application

    Sub New()
    End Sub

    Private Sub ApplicationStartup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf OnAppDomainUnhandledException

        ' Setting the App Version using the number in the Application properties/Assembly info
        If ApplicationDeployment.IsNetworkDeployed Then
            AppProperties.AssemblyVersion = ApplicationDeployment.CurrentDeployment.CurrentVersion
        Else
            ' Setting the App Version using the number in the Application properties/Assembly info
            AppProperties.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End If

        ' Starting the Application
        M4ControlerWpf.AppControler.StartApplication()
    End Sub
    Public Sub OnApplicationExit(sender As Object, e As ExitEventArgs) Handles Me.[Exit]
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If

        ' Code 99 is set only by OnUnhandledException, which has already called CloseApplication,
        ' so saving here would repeat it.
        If e.ApplicationExitCode <> 99 Then
            CloseApplication()
        End If

    End Sub
    Public Sub CloseApplication()
        'Save all important objects before exit
        SaveUserDBDefinitions()
        SaveUserSettings()
    End Sub


    ''' <summary>
    ''' This will allow to catch the exception of the WPF Framework
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Marking the exception handled keeps WPF from ending the process at once, so the shared
        ' handler can save data and shut down with code 99.
        e.Handled = True
        OnUnhandledException(e.Exception)
    End Sub

    ' catches unhandled asynchronous exceptions
    Private Sub OnAppDomainUnhandledException(sender As Object, args As UnhandledExceptionEventArgs)
        ' ExceptionObject need not be an Exception, so its text is wrapped in a new one, and the
        ' original stack survives only inside the message.
        OnUnhandledException(New Exception(args.ExceptionObject.ToString()))
    End Sub
    Private Sub OnUnhandledException(exception As Exception)
        ShowExceptionMessage("Unexpected exception", exception.Message)
        LogManager.LogException("Unexpected exception", exception)
        Try
            ' A failure while saving is logged, so the shutdown below still runs.
            CloseApplication()
        Catch ex As Exception
            LogException("Exception on Application.CloseApplication", ex)
        End Try
        ' Shutdown is marshalled to the dispatcher because this path can be reached from a non-UI
        ' thread.
        Application.Current.Dispatcher.Invoke(New Action(Sub() Application.Current.Shutdown(99)))
    End Sub
    Private Sub LogException(sMessage As String, exception As Exception)
        Try
            LogManager.LogException(sMessage, exception)
        Catch ex As Exception
            ShowExceptionMessage("Error writing exception report", ex.Message)
        End Try
    End Sub

    Private Sub ShowExceptionMessage(title As String, message As String)
        Try
            MessageBox.Show(title & ": " & vbCrLf & vbCrLf & message, AppProperties.AppName, MessageBoxButton.OK, MessageBoxImage.[Error])
        Catch ex As Exception

        End Try
    End Sub
End Class
