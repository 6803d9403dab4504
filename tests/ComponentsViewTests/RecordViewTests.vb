Imports M4ComponentsView.VoiceAdapter

''' <summary>Client view models — the record jobs on MariaDB, driven as 001's screens drive them.</summary>
Public Class RecordViewTests

    ''' <summary>
    ''' Each test instance calls Start, but Start returns at once after its first run. The model and
    ''' tables are therefore shared by all tests, and each test adds records under names of its own.
    ''' </summary>
    Public Sub New()
        TestClient.Start()
    End Sub

    Private Shared Function Field(view As EmployRowView, columnName As String) As EmployFieldView
        ' Single throws if the view has no field with that column name, or more than one.
        Return view.EmployFieldViews.Single(Function(item) item.EmployField.AccessField.DataField.ColumnName = columnName)
    End Function

    Private Shared Function EditLocks(M4ID As Guid) As Integer
        ' This counts the record's edit-lock rows, using TestClient's one-GUID Query.
        Return Query("SELECT M4ID FROM M4EditLock WHERE M4ID = @M4ID", M4ID).Rows.Count
    End Function

    <Fact>
    Public Sub SearchWithAParameterListsTheMatchesAndOpensTheSelectedOne()
        ' Two of these three names match the pattern "Search An*". With more than one hit, the
        ' search opens a results view instead of opening a record directly.
        Dim anna = AddRecord(Customers, "Search Anna")
        Dim anton = AddRecord(Customers, "Search Anton")
        AddRecord(Customers, "Search Bert")
        ' A child row under the second record gives the opened record exactly one child view,
        ' whose header is the item.
        Dim order As New EmployRow(EmployReader.ReadEmploy(Customers, anton.M4ID), Customers.ChildNodes.First())
        order.Fields.First().FieldValue.Value = "Tea"
        ' Saving and closing through the root row stores the record with its child and leaves no
        ' lock behind before the client opens it.
        order.EmployRootRow.Save()
        order.EmployRootRow.Close()
        Dim client As New TestComponent

        client.SearchView.SearchParameterViews(0).SearchParameterField.ParameterValue = "Search An*"
        client.SearchView.OpenEmployList()
        Dim results = client.Results
        ' The result row is picked by M4ID. ConvertToGuid turns the column value, as the database
        ' returns it, into a Guid.
        results.SelectedItem = results.Search.Result.DefaultView.Cast(Of DataRowView).Single(Function(item) Customers.DataNode.DBAdapter.ConvertToGuid(item("M4ID")) = anton.M4ID)
        ' Opening under the results view makes the record the only child of Results rather than of
        ' Root.
        client.Commons.ReadEmploy(results.SelectedItem.Row, results.Search, results)

        Assert.Equal(2, results.Search.Result.Rows.Count)
        Dim record = Assert.IsType(Of EmployView)(results.ChildItems.Single())
        Assert.Equal("Search Anton", record.Header)
        Assert.True(record.IsSelected)
        Assert.Equal("Tea", Assert.IsType(Of EmployRowView)(record.ChildItems.Single()).Header)
        ' Closing releases the edit lock, as the edit test checks, so later tests find no leftover
        ' lock.
        client.Commons.CloseEmploy.Invoke(record)
        ' A parameter with no title and no field yet still names itself in the search summary.
        Dim undefined As New SearchParameterField(client.SearchView.AccessModelNode) With {.ParameterValue = "x"}
        Assert.Equal("Undefined Parameter = x", undefined.GetEmployInfo())
    End Sub

    <Fact>
    Public Sub AnEditShowsTheRefusedValueIsSavedAndTheLockIsReleasedOnClose()
        Dim customer = AddRecord(Customers, "Edit Carla")
        Dim client As New TestComponent
        ' One hit opens the record directly under Root.
        Dim record = client.Open("Edit Carla")
        Dim age = Field(record, "Age")

        ' Age is integer data, so a text value is refused: the field value reports errors for its
        ' Value property.
        age.EmployField.FieldValue.Value = "old"
        Assert.True(age.EmployField.FieldValue.HasErrors)
        Assert.NotEmpty(age.EmployField.FieldValue.GetErrors("Value"))
        age.EmployField.FieldValue.Value = 41
        Assert.False(age.EmployField.FieldValue.HasErrors)
        ' While the record is open and edited, it has exactly one edit-lock row.
        Assert.Equal(1, EditLocks(customer.M4ID))
        record.SaveCommand.Execute(Nothing)
        ' This edit comes after the save and is never stored.
        Field(record, "Phone").EmployField.FieldValue.Value = "222"
        ' With the answer No, CloseEmploy skips the save but still closes. The stored phone
        ' therefore stays null.
        client.DialogAnswer = MessageResult.No
        Assert.True(client.Commons.CloseEmploy(record))

        Assert.Equal(0, EditLocks(customer.M4ID))
        Dim stored = EmployReader.ReadEmploy(Customers, customer.M4ID)
        Assert.Equal(41, CInt(stored.Fields("Age").FieldValue.Value))
        Assert.Null(stored.Fields("Phone").FieldValue.Value)
    End Sub

    <Fact>
    Public Sub ClosingWithUnsavedFieldsAsksWithTheEditedFieldsAndStaysOpenOnCancel()
        AddRecord(Customers, "Close Dora")
        Dim client As New TestComponent
        Dim record = client.Open("Close Dora")
        Field(record, "Phone").EmployField.FieldValue.Value = "111"
        ' With the answer Cancel, CloseEmploy returns False before view.Close, so the record stays
        ' among Root's children.
        client.DialogAnswer = MessageResult.Cancel

        Assert.False(client.Commons.CloseEmploy(record))

        Assert.Equal(EditedFieldsDialogType.SaveAndClose, client.AskedDialog)
        Assert.Equal("Phone", record.EditedFieldsNodes.Single().Fields.Single().AccessField.Header)
        Assert.Contains(record, client.Root.ChildItems)
        ' With the answer Yes, SaveEmploy runs CheckSave and Save, and the view is then closed.
        client.DialogAnswer = MessageResult.Yes
        Assert.True(client.Commons.CloseEmploy(record))
        Assert.DoesNotContain(record, client.Root.ChildItems)
        Assert.Equal("111", EmployReader.ReadEmploy(Customers, record.EmployRow.M4ID).Fields("Phone").FieldValue.Value)
    End Sub

    <Fact>
    Public Sub ANewRecordWithAChildRecordIsSavedOnceItsRequiredFieldIsSet()
        Dim client As New TestComponent
        ' The new, empty record view reaches Root through the AddEmploy handler, which adds its
        ' commands, including the new-child commands.
        client.SearchView.AddRecord()
        Dim record = client.Root.ChildItems.OfType(Of EmployView).Single()
        ' The command whose parameter is an AccessNode adds a child row. There is one such command
        ' because the customer node has one child node.
        record.ContextMenuItems.Single(Function(command) TypeOf command.Parameter Is AccessNode).Execute(Nothing)
        Dim order = Assert.IsType(Of EmployRowView)(record.ChildItems.Single())
        Field(order, "Item").EmployField.FieldValue.Value = "Coffee"

        ' Only Name is NotNull, so CheckSave lists exactly that field. The child's Item is not
        ' required.
        Assert.Equal({"Name"}, Assert.Throws(Of NotNullableFieldsException)(Sub() record.CheckSave()).NotNullableFields)
        Field(record, "Name").EmployField.FieldValue.Value = "New Emma"
        record.SaveCommand.Execute(Nothing)

        Dim stored = EmployReader.ReadEmploy(Customers, record.EmployRow.M4ID)
        Assert.Equal("New Emma", stored.Header)
        Assert.Equal("Coffee", stored.ChildNodes.Single().Rows.Single().Header)
        ' Both views were selected when AddEmploy added them.
        Assert.True(record.IsSelected)
        Assert.True(order.IsSelected)
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhileAVisitPicksTheCustomerAndAllowedAfterwards()
        Dim customer = AddRecord(Customers, "Delete Fred")
        ' The visit's Customer field holds the customer's name, which is the value field of the
        ' customer list.
        Dim visit = AddRecord(Visits, "Delete Fred")
        Dim client As New TestComponent
        Dim record = client.Open("Delete Fred")

        ' The refusal names the referenced record by its header.
        Dim refused = Assert.Throws(Of ReferenceException)(Sub() record.CheckDelete())
        Assert.Equal("Delete Fred", refused.ReferenceData.SelectionReferences.Single().TargetRecord)
        EmployReader.ReadEmploy(Visits, visit.M4ID).Delete()
        ' With the visit deleted, no reference is left and CheckDelete passes.
        record.CheckDelete()
        record.DeleteCommand.Execute(Nothing)

        Assert.DoesNotContain(record, client.Root.ChildItems)
        Assert.Throws(Of RecordNotFoundException)(Sub() EmployReader.ReadEmploy(Customers, customer.M4ID))
    End Sub

    <Fact>
    Public Sub IncomingAndOutgoingCallsAreWrittenLinkedToTheOpenRecord()
        Dim number = "6543210"
        Dim client As New TestComponent
        ' Nothing leaves Age unset. The number is stored as Phone, the field marked as the phone
        ' number.
        Dim caller = AddRecord(Customers, "Call Gina", Nothing, number)
        Dim adapter = DirectCast(Model.ComponentModel.SelectedVoiceAdapter, TestVoiceAdapter)

        ' The open lock is switched on only for the incoming call. Finally switches it off again
        ' even on failure, because the node is shared with the other tests.
        Customers.UseOpenLock = True
        Try
            Dim incoming = adapter.Phone.DialRemote(number, adapter.View.PhoneNumber)
            adapter.Phone.PickUp(incoming)
            adapter.Phone.Clear(incoming)
        Finally
            Customers.UseOpenLock = False
        End Try
        ' Once the call is cleared, no open-lock row remains for the caller.
        Assert.Equal(0, Query("SELECT M4ID FROM M4OpenLock WHERE M4ID = @M4ID", caller.M4ID).Rows.Count)
        Dim record = client.Open(caller.Header)
        Field(record, "Phone").CallCommand.Execute(Nothing)
        ' No message was shown, so the call command raised no error.
        Assert.Null(TestWindow.LastMessage)
        ' MakeCall stored the call ID in invariant culture, so CInt reads it back.
        Dim outgoing = CInt(adapter.View.SelectedVoiceCall.CallID)
        adapter.Phone.PickUpRemote(outgoing)
        adapter.Phone.Clear(outgoing)

        ' Sorted by Bound, the first row has the customer calling the adapter's own number, and
        ' the second is the reverse. The last column, 1, shows that each row has a delivery date.
        Dim calls = Query("SELECT Bound, CallingNumber, CalledNumber, DeliveryDate IS NOT NULL FROM M4VoiceCalls WHERE DataM4ID = @M4ID ORDER BY Bound", record.EmployRow.M4ID)
        Assert.Equal({"1 " & number & " 0123456 1", "2 0123456 " & number & " 1"},
                     calls.Rows.Cast(Of DataRow).Select(Function(row) String.Join(" ", row.ItemArray)))
        ' A call ID the view has never seen throws.
        Assert.Throws(Of CallNotFoundException)(Sub() adapter.View.OnEstablished("0"))
        client.Commons.CloseEmploy.Invoke(record)
    End Sub

    <Fact>
    Public Sub SavingIsRefusedWithoutEditsOrWithoutWritePermission()
        AddRecord(Customers, "Refuse Hans")
        Dim record = New TestComponent().Open("Refuse Hans")

        Assert.Throws(Of NoEditedFieldsException)(Sub() record.CheckSave())
        ' Save gives its own exception when nothing is edited.
        Assert.Throws(Of NoEditedFieldsAfterReloadingException)(Sub() record.Save())
        ' Finally restores Roles even on failure, since the access model is shared by all tests.
        Model.AccessModel.WritePermission.PermissionType = RootPermissionType.No
        Try
            Assert.Throws(Of PermissionException)(Sub() record.CheckSave())
        Finally
            Model.AccessModel.WritePermission.PermissionType = RootPermissionType.Roles
        End Try
        ' Closing leaves no edit lock for later tests.
        record.Close()
    End Sub

    <Fact>
    Public Sub OpenNextClosesTheRecordAndOpensTheNextOneOfTheSearch()
        AddRecord(Customers, "Next Ida")
        AddRecord(Customers, "Next Jan")
        Dim client As New TestComponent
        ' The pattern matches both records, so the search makes a results view.
        client.SearchView.SearchParameterViews(0).SearchParameterField.ParameterValue = "Next *"
        client.SearchView.OpenEmployList()
        Dim rows = client.Results.Search.Result.Rows
        client.Commons.ReadEmploy(rows(0), client.Results.Search, client.Results)
        Dim first = DirectCast(client.Results.ChildItems.Single(), EmployView)

        ' The open-next command is not there by default and has to be added before it can run.
        first.AddOpenNextCommand()
        first.OpenNextCommand.Execute(Nothing)

        Dim second = DirectCast(client.Results.ChildItems.Single(), EmployView)
        Assert.NotSame(first, second)
        ' The view that replaced the first one holds the second result row.
        Assert.Equal(Customers.DataNode.DBAdapter.ConvertToGuid(rows(1)("M4ID")), second.EmployRow.M4ID)
        second.Close()
    End Sub

    <Fact>
    Public Sub ACloneOfTheCommonsKeepsItsSettingsAndCallbacksButNotTheListeners()
        Dim commons As New ComponentCommons With {.SaveDialogType = SaveDialogType.ShowDialog}
        commons.ReadEmploy = Sub(row, search, view)
                             End Sub
        Dim changes = 0
        AddHandler commons.PropertyChanged, Sub(sender, e) changes += 1

        ' The copy is changed only after cloning, so the original keeps its dialog type.
        Dim copy = commons.Clone()
        copy.SaveDialogType = SaveDialogType.NoDialog

        ' Zero changes shows that the original's listener was not carried over to the copy, and
        ' that changing the copy raised nothing on the original.
        Assert.Equal(0, changes)
        Assert.Equal(SaveDialogType.ShowDialog, commons.SaveDialogType)
        Assert.Same(commons.ReadEmploy, copy.ReadEmploy)
    End Sub

End Class
