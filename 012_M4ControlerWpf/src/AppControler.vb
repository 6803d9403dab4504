Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Exceptions
Imports M4LibWpf.DB
Imports M4LibWpf.ExceptionControls
Imports M4LibWpf.MainControls
Imports M4View.Common
Imports M4View.Main
Imports M4View.Messaging

''' <summary>
''' Starts a program of the platform (the client, or the Creator with M4AppType Creator): registers
''' the WPF classes that the view layers create by type, opens the main window and shows in it the
''' page that each MainControlRequest names.
''' </summary>
Public Class AppControler

    ''' <summary>
    ''' The page type shown for each request. The client page comes from the application model, and
    ''' a program adds its own pages here before StartApplication (the Creator: AppDBCreatorControl,
    ''' AppModelControl, LicenseControl).
    ''' </summary>
    Public Shared ReadOnly Property PageTypes As New Dictionary(Of MainControlType, Type) From {
        {MainControlType.StartControl, GetType(StartControl)},
        {MainControlType.UserDBDefinitionsControl, GetType(UserDBDefinitionsControl)},
        {MainControlType.DBDefinitionSelectorControl, GetType(DBDefinitionSelectorControl)},
        {MainControlType.AboutControl, GetType(AboutControl)},
        {MainControlType.OptionsControl, GetType(OptionsControl)}}

    Private Shared mainWindow As MainWindow
    Private Shared currentPage As IComponent

    Public Shared Sub StartApplication()
        GALNOTIA.Tools.Resources.ImplementationType = GetType(M4LibWpf.Common.ResourceWpf)
        M4LibWpf.Common.ResourceAdapter.SetResources()
        MessageView.ImplementationTypeWindow = GetType(M4LibWpf.Dialogs.MessageDialog)
        MessageView.ImplementationTypeControl = GetType(M4LibWpf.Controls.MessageControl)
        ClipboardView.ImplementationType = GetType(M4LibWpf.Common.ClipboardWpf)
        GALNOTIA.Dialogs.FileDialogView.ImplementationType = GetType(M4LibWpf.Dialogs.FileDialog)

        ' Dialogs take the application's main window as their owner.
        mainWindow = New MainWindow With {.DataContext = SharedView.BindingView}
        Application.Current.MainWindow = mainWindow
        AddHandler mainWindow.Closing, AddressOf OnMainWindowClosing
        AddHandler SharedView.MainControlsView.MainControlRequest, AddressOf OnMainControlRequest
        AddHandler M4App.DBDefinitionChanged, AddressOf OnDBDefinitionChanged
        mainWindow.Show()

        ShowFirstPage()
    End Sub

    ''' <summary>
    ''' Terms of use until they are accepted, then the database: the definitions editor when none is
    ''' complete, the only one opened at once, or the selector among several.
    ''' </summary>
    Private Shared Sub ShowFirstPage()
        If Not M4App.UserSettings.UsageAccepted Then
            ShowPage(New AcceptUsageControl)
            Return
        End If
        Select Case M4App.CompleteDBDefinitions.Count
            Case 0
                SharedView.MainControlsView.ShowMainControl(MainControlType.UserDBDefinitionsControl)
            Case 1
                SharedView.BindingView.SetSelectedDBDefinition(M4App.CompleteDBDefinitions(0))
            Case Else
                SharedView.MainControlsView.ShowMainControl(MainControlType.DBDefinitionSelectorControl)
        End Select
    End Sub

    ''' <summary>
    ''' The current page may refuse to close (cancel); then it stays.
    ''' </summary>
    Public Shared Sub ShowPage(page As IComponent)
        Dim cancel As Boolean
        If currentPage IsNot Nothing Then currentPage.OnClosing(cancel)
        If cancel Then Return
        currentPage = page
        mainWindow.ShowComponent(page)
    End Sub

    Private Shared Sub OnMainControlRequest(mainControlType As MainControlType)
        Select Case mainControlType
            Case MainControlType.ClientControl
                ShowPage(GetClientPage())
            Case MainControlType.StartControl
                ' Asked for once the terms are accepted: the start goes on to the database, after
                ' this request has moved the menu check.
                If M4App.DBDefinition Is Nothing Then
                    mainWindow.Dispatcher.BeginInvoke(New Action(AddressOf ShowFirstPage))
                Else
                    ShowPage(New StartControl)
                End If
            Case Else
                If PageTypes.ContainsKey(mainControlType) Then
                    ShowPage(DirectCast(Activator.CreateInstance(PageTypes(mainControlType)), IComponent))
                Else
                    MessageView.Show(New StandardException("No page registered for " & mainControlType.ToString))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The client control that the live application model names, loaded once per model.
    ''' </summary>
    Private Shared Function GetClientPage() As IComponent
        Try
            Dim page = M4App.ClientAppModel.ComponentModel.ClientComponentObject
            If page Is Nothing Then Throw New StandardException("The application model names no client control.")
            Return page
        Catch ex As Exception
            Return New ClientExceptionControl(New MessageData(ex))
        End Try
    End Function

    ''' <summary>
    ''' A newly selected database is tested and opened; the client then loads its live application
    ''' model and shows its client page, the Creator shows its start page.
    ''' </summary>
    Private Shared Sub OnDBDefinitionChanged()
        Dim definition = M4App.DBDefinition
        If definition Is Nothing Then Return
        Try
            definition.TestResult = M4App.GetDBAdapter(definition).Test()
        Catch ex As Exception
            definition.TestResult = New TestResult(TestResultType.NotPassed, GALNOTIA.Tools.Resources.GetString("ExprDatabaseAdapterCreationFailed"), ex.Message)
        End Try
        ' A failed definition does not stay the active one, so that choosing it again tests it anew.
        If definition.TestResult.Result <> TestResultType.Passed Then
            SharedView.BindingView.SetSelectedDBDefinition(Nothing)
            ShowPage(New DBTestExceptionControl(definition.TestResult))
            Return
        End If
        M4App.Session.OpenSession()
        If M4App.AppSettings.M4AppType = M4AppType.Creator Then
            SharedView.MainControlsView.ShowMainControl(MainControlType.StartControl)
            Return
        End If
        Try
            M4App.LoadClientAppModel()
        Catch ex As Exception
            M4App.Session.CloseSession()
            SharedView.BindingView.SetSelectedDBDefinition(Nothing)
            ShowPage(New AppModelExceptionControl(New MessageData(ex)))
            Return
        End Try
        SharedView.MainControlsView.ShowMainControl(MainControlType.ClientControl)
    End Sub

    Private Shared Sub OnMainWindowClosing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim cancel As Boolean
        If currentPage IsNot Nothing Then currentPage.OnClosing(cancel)
        e.Cancel = cancel
        If Not cancel Then M4App.Session.CloseSession()
    End Sub

End Class
