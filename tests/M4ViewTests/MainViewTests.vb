''' <summary>
''' The view models of the start pages: database definitions, options and navigation.
''' </summary>
Public Class MainViewTests

    ''' <summary>
    ''' xUnit makes one instance per test, so the window front is registered before each.
    ''' </summary>
    Public Sub New()
        TestWindow.Register()
    End Sub

    ''' <summary>
    ''' Server, schema, user and password are all set, which makes the definition complete for the
    ''' binding tests.
    ''' </summary>
    Private Shared Function CompleteDefinition() As DBDefinition
        Return New DBDefinition With {.Title = "Shop", .ServerName = "localhost", .SchemaName = "shop", .UserName = "clerk", .Password = "secret"}
    End Function

    <Fact>
    Public Sub UserDBDefinitions_AddCopyRemove()
        Dim view As New UserDBDefinitionsView
        ' Each add selects the new definition and titles it apart from the existing ones.
        view.AddDBDefinition()
        Dim first = view.SelectedDBDefinitionView.DBDefinition
        view.AddDBDefinition()
        Dim second = view.SelectedDBDefinitionView.DBDefinition
        Assert.NotEqual(first.Title, second.Title)
        Assert.Contains(second, M4App.UserDBDefinitions.Items)
        Assert.True(view.RemoveDefinitionCommand.IsEnabled)

        ' The copy leaves the test result out and keeps it on the definition.
        second.TestResult = New TestResult(TestResultType.Passed)
        view.CopyDBDefinitionCommand.Execute(Nothing)
        ' TestClipboard.Text holds what the copy command placed, so the XML can be searched for
        ' the title element.
        Assert.Contains("<Title>" & second.Title & "</Title>", TestClipboard.Text)
        Assert.DoesNotContain("TestResult", TestClipboard.Text)
        Assert.NotNull(second.TestResult)

        ' Removal asks first; only Yes removes.
        TestWindow.Answer = MessageResult.No
        view.RemoveDefinitionCommand.Execute(Nothing)
        ' The window front records the message it was shown and returns Answer.
        Assert.Equal(MessageButtons.YesNo, TestWindow.LastMessage.DisplayButtons)
        Assert.Contains(second, M4App.UserDBDefinitions.Items)
        TestWindow.Answer = MessageResult.Yes
        view.RemoveDefinitionCommand.Execute(Nothing)
        Assert.DoesNotContain(second, M4App.UserDBDefinitions.Items)
        Assert.DoesNotContain(view.DBDefinitionViews, Function(v) v.DBDefinition Is second)
        ' Removing the selected definition leaves no selection, which disables the remove command.
        Assert.Null(view.SelectedDBDefinitionView)
        Assert.False(view.RemoveDefinitionCommand.IsEnabled)

        ' The lowest free number is taken again.
        view.AddDBDefinition()
        ' First keeps the lower number, so the freed one is second's, and the new title equals
        ' second.Title.
        Assert.Equal(second.Title, view.SelectedDBDefinitionView.DBDefinition.Title)
    End Sub

    <Fact>
    Public Sub DBDefinitionView_CreatesAndCopiesConnectionString()
        Dim definition = CompleteDefinition()
        Dim view As New DBDefinitionView(definition)
        ' The string is built from server, schema, user and password. With Windows authentication
        ' the credentials give way to Trusted_Connection=True.
        view.CreateConnectionStringCommand.Execute(Nothing)
        Assert.Equal("Server=localhost;Database=shop;User Id=clerk;Password=secret;", definition.CustomConnectionString)
        view.CopyConnectionStringCommand.Execute(Nothing)
        Assert.Equal(definition.CustomConnectionString, TestClipboard.Text)

        definition.WindowsAuthentication = True
        view.CreateConnectionStringCommand.Execute(Nothing)
        Assert.Equal("Server=localhost;Database=shop;Trusted_Connection=True;", definition.CustomConnectionString)
    End Sub

    <Fact>
    Public Sub DBDefinitionView_StatusFollowsCompletenessAndTest()
        Dim definition As New DBDefinition With {.ServerName = "localhost"}
        Dim view As New DBDefinitionView(definition)
        ' Without schema or credentials the status is BlurredBrush and the definition can't be
        ' set. Schema plus Windows authentication gives OrangeLightBrush while untested, and a
        ' failed test turns it red with its reason.
        Assert.Equal("BlurredBrush", view.StatusColor)
        Assert.False(view.SetM4AppDBDefinitionCommand.IsEnabled)

        definition.SchemaName = "shop"
        definition.WindowsAuthentication = True
        Assert.Equal("OrangeLightBrush", view.StatusColor)
        Assert.True(view.SetM4AppDBDefinitionCommand.IsEnabled)
        definition.TestResult = New TestResult(TestResultType.NotPassed, "refused")
        Assert.Equal("RedLightBrush", view.StatusColor)
        Assert.Equal("refused", view.ResultDescription)
        Assert.True(view.HasDetails)
    End Sub

    <Fact>
    Public Sub BindingView_SelectionFollowsCompleteDefinitions()
        Dim definition = CompleteDefinition()
        ' The assertions on CanShowClientControl and CanSelectDB below hold for the BackOffice app
        ' type, so that type is checked first.
        Assert.Equal(M4AppType.BackOffice, M4App.AppSettings.M4AppType)
        M4App.UserDBDefinitions.Items.Add(definition)
        ' CompleteDBDefinitions follows the user's definitions, so adding one to the list is
        ' enough.
        Assert.Contains(definition, M4App.CompleteDBDefinitions)

        SharedView.BindingView.SetSelectedDBDefinition(definition)
        Assert.Same(definition, M4App.DBDefinition)
        Assert.True(SharedView.BindingView.CanShowClientControl)
        Assert.False(SharedView.BindingView.CanSelectDB)

        ' Removing the selected definition from the user list clears both the selection and the
        ' app's definition.
        M4App.UserDBDefinitions.Items.Remove(definition)
        Assert.Null(SharedView.BindingView.SelectedDBDefinition)
        Assert.Null(M4App.DBDefinition)
    End Sub

    <Fact>
    Public Sub BindingView_ClearedDefinitionIsChosenAndTestedAgain()
        ' The start clears a definition that failed its test or model load; choosing it again
        ' must then reach the start once more.
        Dim definition = CompleteDefinition()
        Dim view As New DBDefinitionView(definition)
        Dim chosen As New List(Of DBDefinition)
        ' The handler records the app's definition at each change, so the list shows every set and
        ' clear in order.
        Dim handler As M4App.DBDefinitionChangedEventHandler = Sub() chosen.Add(M4App.DBDefinition)
        AddHandler M4App.DBDefinitionChanged, handler
        view.SetM4AppDBDefinitionCommand.Execute(Nothing)
        ' Once set, the command is disabled for the definition now in use.
        Assert.False(view.SetM4AppDBDefinitionCommand.IsEnabled)

        SharedView.BindingView.SetSelectedDBDefinition(Nothing)
        Assert.True(view.SetM4AppDBDefinitionCommand.IsEnabled)
        Assert.True(SharedView.BindingView.CanSelectDB)
        view.SetM4AppDBDefinitionCommand.Execute(Nothing)
        RemoveHandler M4App.DBDefinitionChanged, handler
        ' Cleared again after the handler is removed, so later tests start without a definition
        ' and the list gets no fourth entry.
        SharedView.BindingView.SetSelectedDBDefinition(Nothing)

        ' Set, cleared, set again: the third entry shows that choosing the same definition after a
        ' clear raises the change once more.
        Assert.Equal({definition, Nothing, definition}, chosen)
    End Sub

    <Fact>
    Public Sub Options_LanguageChangeIsStored()
        Dim view As New OptionsView
        ' The key is stored in user settings as soon as a language is set, and Nothing is refused.
        view.SelectedLanguage = New LanguageFile With {.LanguageKey = "DE"}
        Assert.Equal("DE", M4App.UserSettings.LanguageKey)
        Assert.Throws(Of ArgumentNullException)(Sub() view.SelectedLanguage = Nothing)

        ' A key without a language file falls back to English, from the shipped Languages.xml.
        Dim reopened As New OptionsView
        Assert.Equal("LanguageEN.xaml", reopened.SelectedLanguage.FileName)
        Assert.Equal("EN", M4App.UserSettings.LanguageKey)
    End Sub

    <Fact>
    Public Sub MainControls_RequestComesBeforeTheCheckMoves()
        Dim view As New MainControlsView
        Dim requests As New List(Of String)
        ' The handler reads AboutControlIsChecked while the request is raised, so each entry shows
        ' the check state before the move.
        AddHandler view.MainControlRequest, Sub(type) requests.Add(type.ToString & ":" & view.AboutControlIsChecked)
        view.ShowMainControl(MainControlType.AboutControl)
        view.ShowMainControl(MainControlType.OptionsControl)
        ' The About request saw nothing checked, and the Options request saw About still checked,
        ' so the event precedes the change of checks.
        Assert.Equal({"AboutControl:False", "OptionsControl:True"}, requests)
        Assert.True(view.OptionsControlIsChecked)
        Assert.False(view.AboutControlIsChecked)

        ' The start page has no menu entry: nothing stays checked.
        view.ShowMainControl(MainControlType.StartControl)
        Assert.False(view.OptionsControlIsChecked)
    End Sub

End Class
