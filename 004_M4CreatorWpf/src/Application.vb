' Starts the Creator and saves user data on the way out. Startup records the assembly version (the
' ClickOnce version when network-deployed), registers three page control types with AppControler,
' then calls StartApplication. A normal exit saves DB definitions and user settings. An unhandled
' exception from the dispatcher or the AppDomain is shown, logged and saved, then ends the program
' with exit code 99 so the Exit handler does not save a second time.
Imports GALNOTIA.M4App
Imports GALNOTIA.Tools
Imports M4View.Main
Imports M4ControlerWpf
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices

Friend Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info As AssemblyInfo
        Get
            Return New AssemblyInfo(System.Reflection.[Assembly].GetExecutingAssembly)
        End Get
    End Property

    ''' <summary>
    ''' The Creator's pages are registered with the shared start, which then opens the main window
    ''' (Settings/AppSettings.xml gives M4AppType Creator).
    ''' </summary>
    Private Sub ApplicationStartup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' The AppDomain event also sees exceptions thrown on non-UI threads, which
        ' DispatcherUnhandledException does not report.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf OnAppDomainUnhandledException
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            AppProperties.AssemblyVersion = System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion
        Else
            AppProperties.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End If

        AppControler.PageTypes(MainControlType.AppDBCreatorControl) = GetType(AppDB.AppDBCreatorControl)
        AppControler.PageTypes(MainControlType.AppModelControl) = GetType(ApplicationModel.AppModelControl)
        AppControler.PageTypes(MainControlType.LicenseControl) = GetType(License.LicenseControl)
        AppControler.StartApplication()
    End Sub

    ''' <summary>
    ''' Exit code 99 comes from OnUnhandledException, which has already saved.
    ''' </summary>
    Private Sub OnApplicationExit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.[Exit]
        If e.ApplicationExitCode <> 99 Then CloseApplication()
    End Sub

    Private Sub CloseApplication()
        SaveUserDBDefinitions()
        SaveUserSettings()
    End Sub

    Private Sub OnDispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Marking it handled keeps WPF from tearing the process down here, so the message, log and
        ' save can run before the explicit shutdown with code 99.
        e.Handled = True
        OnUnhandledException(e.Exception)
    End Sub

    Private Sub OnAppDomainUnhandledException(sender As Object, args As System.UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object and need not be an Exception, so its text is wrapped in
        ' a new one and the original stack survives only inside the message.
        OnUnhandledException(New Exception(args.ExceptionObject.ToString()))
    End Sub

    ''' <summary>
    ''' Shown, logged and saved, then the program shuts down; a failed save is only logged.
    ''' </summary>
    Private Sub OnUnhandledException(exception As Exception)
        Try
            MessageBox.Show("Unexpected exception: " & vbCrLf & vbCrLf & exception.Message, AppProperties.AppName, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
        End Try
        LogManager.LogException("Unexpected exception", exception)
        Try
            CloseApplication()
        Catch ex As Exception
            LogManager.LogException("Exception on Application.CloseApplication", ex)
        End Try
        ' Shutdown must run on the UI thread, and an AppDomain exception can arrive on another
        ' thread, so the call is marshalled through the Dispatcher.
        Dispatcher.Invoke(New Action(Sub() Shutdown(99)))
    End Sub

End Class
