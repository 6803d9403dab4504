Imports GALNOTIA.Exceptions
Imports M4View.Editors

''' <summary>
''' The message dialog's rules and the collection editor.
''' </summary>
Public Class MessagingAndEditorTests

    Public Sub New()
        TestWindow.Register()
    End Sub

    <Fact>
    Public Sub MessageDialog_ButtonsAndSeverity()
        Dim question As New MessageDialogView(New MessageData("Go on?") With {.Buttons = MessageButtons.YesNoCancel})
        ' The array order is Ok, Yes, No, Cancel. A YesNoCancel question hides only Ok, defaults
        ' to Yes and uses info styling.
        Assert.Equal({False, True, True, True}, {question.OkButtonIsVisibile, question.YesButtonIsVisibile, question.NoButtonIsVisibile, question.CancelButtonIsVisibile})
        Assert.True(question.YesIsDefaultResult)
        Assert.Equal("MessageQuestionIcon", question.IconKey)
        Assert.Equal("InfoBrush", question.SeverityBrush)

        ' A StandardException brings its own severity; any other exception is an Exception.
        Dim warning As New MessageDialogView(New MessageData(New StandardException("Low disk") With {.Severity = ExceptionSeverity.Warning}) With {.LogExceptionData = False})
        Assert.Equal("WarningBrush", warning.SeverityBrush)
        Assert.Equal("MessageWarningIcon", warning.IconKey)
        Assert.Equal("Low disk", warning.MessageData.DisplayMessage)
        Assert.True(warning.OkButtonIsVisibile AndAlso warning.OkIsDefaultResult)
        Dim failure As New MessageDialogView(New MessageData(New InvalidOperationException("Broken")) With {.LogExceptionData = False})
        Assert.Equal("ExceptionBrush", failure.SeverityBrush)
        ' A general exception takes the Exception severity, and its details can be copied.
        Assert.True(failure.MessageData.CanCopyInfo)
    End Sub

    <Fact>
    Public Sub MessageDialog_SendExceptionTitleTellsTheOutcome()
        ' A port freed right after binding is unused at first, so the first send has nothing to
        ' reach.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        M4App.AppSettings.ServiceAddress = address
        Dim view As New MessageDialogView(New MessageData(New InvalidOperationException("Broken")) With {.LogExceptionData = False})
        Dim titles As New List(Of String)
        ' Each change of SendExceptionTitle is recorded, so the list shows the title after the
        ' failed send and after the successful one.
        AddHandler view.PropertyChanged, Sub(sender, e) If e.PropertyName = "SendExceptionTitle" Then titles.Add(view.SendExceptionTitle)
        Assert.Equal("VerbSendException", view.SendExceptionTitle)

        ' Nothing listens at first; then the service stand-in takes the report.
        view.SendException()
        Dim service As New M4ServiceStandIn.ServiceStandIn(address & "/")
        service.Start()
        view.SendException()
        service.Stop()

        Assert.Equal({"VerbSendExceptionFailed", "VerbExceptionSent"}, titles)
        Assert.Contains(service.ExceptionReports, Function(report) report.Contains("Broken"))
    End Sub

    <Fact>
    Public Sub CollectionView_AddRemoveMove()
        Dim list As New GroupDictionaryItems
        Dim view As New CollectionView(list)
        ' Each added item gets a running number in its title, and Header counts the items.
        view.AddItemCommand.Execute(Nothing)
        view.AddItemCommand.Execute(Nothing)
        view.AddItemCommand.Execute(Nothing)
        Assert.Equal({"Dictionary Item 1", "Dictionary Item 2", "Dictionary Item 3"}, list.Items.Cast(Of ITitledListItem).Select(Function(i) i.Title))
        Assert.Equal("3 Dictionary Items", view.Header)

        Dim third = list.Items(2)
        view.SelectedItem = third
        ' The last item can't move down; moving it up and then down returns it to index 2.
        Assert.False(view.CanMoveDown)
        view.MoveUpCommand.Execute(Nothing)
        Assert.Equal(1, list.Items.IndexOf(third))
        view.MoveDownCommand.Execute(Nothing)
        Assert.Equal(2, list.Items.IndexOf(third))
        view.SelectedItem = list.Items(0)
        Assert.False(view.CanMoveUp)

        ' Removing the first item frees number 1, so the next add reuses it, the lowest free
        ' number, and appends the item at the end.
        view.RemoveItemCommand.Execute(Nothing)
        view.AddItemCommand.Execute(Nothing)
        Assert.Equal({"Dictionary Item 2", "Dictionary Item 3", "Dictionary Item 1"}, list.Items.Cast(Of ITitledListItem).Select(Function(i) i.Title))
        ' No message was shown during any of these steps.
        Assert.Null(TestWindow.LastMessage)
    End Sub

End Class
