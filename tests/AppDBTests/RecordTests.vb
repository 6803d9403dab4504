Imports GALNOTIA.Dialogs
Imports GALNOTIA.EmployModel
Imports GALNOTIA.ExportAdapter

''' <summary>
''' Records — read, edit, validate, save, lock, history, delete, search, selection lists and
''' export, on the live client model of a small application model built here.
''' </summary>
Public Class RecordTests

    ''' <summary>
    ''' This field is shared by all instances, so the model is built, its tables recreated and the
    ''' model saved only once per process, while each test still reloads the client model.
    ''' </summary>
    Private Shared modelStored As Boolean

    Public Sub New()
        TestApp.Start()
        ' The key is set before loading, so LoadClientAppModel picks the live RecordTests model.
        M4App.AppSettings.AppModelKey = "RecordTests"
        If Not modelStored Then
            ' Models left under this key by earlier runs are removed first, so only the fresh
            ' model is stored under it.
            For Each info In AppModelDataAdapter.ReadAppModelInfos().Where(Function(i) i.AppModelKey = "RecordTests")
                AppModelDataAdapter.DeleteAppModel(info.ID)
            Next
            Dim model = BuildModel()
            ' Dropping and recreating the tables from the data model makes each run start with
            ' empty tables that match the current fields.
            TestApp.DropTables(model.DataModel)
            TestApp.CreateTables(model.DataModel)
            AppModelDataAdapter.SaveAppModel(model)
            modelStored = True
        End If
        ' This runs for every test, so each test works on a freshly loaded client model; the
        ' Customers and Categories properties read their nodes from it.
        M4App.LoadClientAppModel()
    End Sub

    ''' <summary>
    ''' Customers with their orders, and categories that a customer's category is selected from; the
    ''' role Tester, read from the model's groups, may do everything.
    ''' </summary>
    Private Shared Function BuildModel() As AppModel
        Dim model As New AppModel With {.Title = "Records", .AppModelKey = "RecordTests", .IsLife = True}
        ' The history tests read AdbCustomersHistory and depend on this setting.
        model.DataModel.WriteHistory = True
        Dim categories = model.DataModel.AddNewRootNode("AdbCategories")
        Dim title = AddField(categories, "Title")
        Dim customers = model.DataModel.AddNewRootNode("AdbCustomers")
        Dim name = AddField(customers, "Name")
        Dim email = AddField(customers, "EMail")
        Dim category = AddField(customers, "Category")
        Dim orders = customers.AddNewChildNode("AdbOrders")
        AddField(orders, "Item")
        Dim addresses = model.DataModel.AddNewRootNode("AdbAddresses")
        AddField(addresses, "City")

        ' The list draws its items from the categories table, and Title is the stored value as
        ' well as the header and order field, so items come back sorted by title.
        Dim list = model.SelectionModel.AddNewSelectionList(categories, "Categories")
        list.ValueField = title
        With list.AddNewSelectionField(title)
            .IsHeaderValue = True
            .IsOrderValue = True
        End With

        Dim tester = model.Roles.AddNewRole(model, "Tester")
        With model.AccessModel
            ' All seven listed permissions are limited to Tester, so without that role from the
            ' group reader the user could not read, write, add, delete, export, see history or
            ' search.
            For Each permission In { .ReadPermission, .WritePermission, .AddPermission, .DeletePermission, .ExportPermission, .HistoryPermission, .SearchPermission}
                permission.PermissionType = RootPermissionType.Roles
                permission.PermissionRoles.Roles.Add(tester)
            Next
        End With
        Dim groupReader As New GroupReader.AppModelGroupReader
        Dim testers As New UserGroup With {.Title = "Testers", .RoleKey = "Tester"}
        ' The current user's full name is the only member of Testers, which gives this user the
        ' Tester role when the client model loads.
        testers.AssignedUsers.Add(New GroupUser With {.LoginName = M4App.UserFullName})
        groupReader.AppModelGroups.UserGroups.Add(testers)
        model.GroupReader.CustomClass.ClassName = GetType(GroupReader.AppModelGroupReader).FullName
        model.GroupReader.Template = groupReader

        ' Access nodes mirror their data nodes, fields and child nodes included.
        Dim customersNode = model.AccessModel.AddNewModelNode(customers, "Customers")
        ' access finds the access field by its DataField reference; Single throws if the node
        ' holds none or more than one for that field.
        Dim access = Function(field As DataField) customersNode.Fields.Single(Function(f) f.DataField Is field)
        access(name).IsHeaderField = True
        access(name).IsSearchResultField = True
        ' The validation has NoSaving set, so an invalid address makes ContainsNoSavingValidation
        ' true for the row, as the validation test checks.
        Dim validation As New ClassDefinition("FieldValidation", access(email))
        validation.CustomClass.ClassName = GetType(EMailValidation).FullName
        validation.Template = New EMailValidation With {.NoSaving = True}
        access(email).Validations.Items.Add(validation)
        ' Customer categories are picked from the Categories list, which is how the delete test
        ' creates a reference from a customer to a category.
        access(category).SelectionList = list
        ' The Search helper fills this parameter with a pattern holding *, which
        ' UseWildcardMultiple makes a wildcard.
        With customersNode.AddSearchParameter("Name")
            .ParameterDataField = name
            .UseWildcardMultiple = True
        End With
        ' The categories node has only Title, so Fields(0) is its header field.
        model.AccessModel.AddNewModelNode(categories, "Categories").Fields(0).IsHeaderField = True
        ' Customers again, each with the address it refers to (the address table is the data parent).
        Dim withAddress = model.AccessModel.AddNewModelNode(customers, "CustomersWithAddress")
        withAddress.Fields.Single(Function(f) f.DataField Is name).IsSearchResultField = True
        Dim address = withAddress.AddNewRootNode(addresses, "Address")
        address.ParentIsChildNode = True
        ' The join test expects this City field in a result column named Address City.
        address.Fields(0).IsSearchResultField = True
        Return model
    End Function

    ''' <summary>
    ''' Every string field is capped at 50 characters, and CType throws if DataProperties is not
    ''' StringProperties; a tagged value such as "Resident " plus a 36-character Guid is 45
    ''' characters, within the cap.
    ''' </summary>
    Private Shared Function AddField(node As DataNode, columnName As String) As DataField
        Dim field = node.AddNewField(columnName)
        CType(field.DataProperties, StringProperties).MaxLength = 50
        Return field
    End Function

    ''' <summary>
    ''' The access nodes are indexed by the order in which BuildModel adds them: 0 Customers, 1
    ''' Categories, 2 CustomersWithAddress, which is read at index 2 in the join test. Reordering
    ''' the AddNewModelNode calls changes what these properties return.
    ''' </summary>
    Private Shared ReadOnly Property Customers As AccessModelNode
        Get
            Return M4App.ClientAppModel.AccessModel.AccessModelNodes(0)
        End Get
    End Property

    Private Shared ReadOnly Property Categories As AccessModelNode
        Get
            Return M4App.ClientAppModel.AccessModel.AccessModelNodes(1)
        End Get
    End Property

    Private Shared Function Value(row As EmployRow, columnName As String) As ValueObject
        ' The field is matched by its data column name; Single throws if the row has no field, or
        ' more than one, for that column.
        Return row.Fields.Single(Function(f) f.AccessField.DataField.ColumnName = columnName).FieldValue
    End Function

    Private Shared Function Items(row As EmployRow) As IEnumerable(Of Object)
        ' Start values of the rows of every child node are gathered and sorted, so a record stored
        ' with Pen and Ink compares equal to {"Ink", "Pen"}.
        Return row.ChildNodes.SelectMany(Function(n) n.Rows).Select(Function(r) Value(r, "Item").StartValue).OrderBy(Function(v) v)
    End Function

    ''' <summary>Stores a new record, with child rows for the items, as a saved form does.</summary>
    Private Shared Function AddRecord(node As AccessModelNode, column As String, text As String, ParamArray orderItems As String()) As Guid
        ' Each child row is created against the new parent row and the first child node, AdbOrders
        ' for Customers; the single Save on the parent stores the children with it, as the read
        ' test confirms.
        Dim row As New EmployRow(node)
        Value(row, column).SetValue(text, Nothing)
        For Each item In orderItems
            Value(New EmployRow(row, node.ChildNodes.First()), "Item").SetValue(item, Nothing)
        Next
        row.Save()
        ' Close follows the save, just as a form closes; the lock test shows that closing is what
        ' removes a record's lock row.
        row.Close()
        Return row.M4ID
    End Function

    Private Shared Function Rename(id As Guid, newName As String) As EmployRow
        ' The record is read again after saving, so the returned row carries the new name as its
        ' start value while the history keeps both versions.
        Dim row = EmployReader.ReadEmploy(Customers, id)
        Value(row, "Name").SetValue(newName, Nothing)
        row.Save()
        row.Close()
        Return EmployReader.ReadEmploy(Customers, id)
    End Function

    Private Shared Function Search(tag As String) As Search
        ' With the tag appended, "Ann*" matches "Ann tag" (star for a space) and "Anna tag" (star
        ' for "a "), but not "Bob tag". The value is set on the shared client-model node and stays
        ' until the next search sets it.
        Customers.SearchParameters(0).ParameterValue = "Ann*" & tag
        Dim result As New Search(Customers, Customers.SearchParameters) With {.ResultType = SearchResultType.EmployList}
        ' ReadSearchResult fills result.Result, which the callers read.
        Call New SearchReader().ReadSearchResult(result)
        Return result
    End Function

    <Fact>
    Public Sub RecordIsReadWithItsChildRows()
        Dim id = AddRecord(Customers, "Name", "Read", "Pen", "Ink")

        Dim row = EmployReader.ReadEmploy(Customers, id)

        Assert.Equal("Read", Value(row, "Name").StartValue)
        Assert.Equal({"Ink", "Pen"}, Items(row))
        ' A newly generated Guid belongs to no record, so the read must throw
        ' RecordNotFoundException.
        Assert.Throws(Of RecordNotFoundException)(Sub() EmployReader.ReadEmploy(Customers, Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub FieldValidationRefusesAnInvalidValueAndAcceptsAValidOne()
        Dim row As New EmployRow(Customers)
        Dim email = Value(row, "EMail")

        ' Setting the value runs the email validation at once; because it is marked NoSaving, the
        ' error blocks saving the whole row.
        email.SetValue("not an address", Nothing)
        Assert.True(email.HasErrors)
        Assert.True(row.ContainsNoSavingValidation())

        email.SetValue("ann@example.org", Nothing)
        Assert.False(email.HasErrors)
        Assert.False(row.ContainsNoSavingValidation())
        ' The row was never saved, so closing it only releases it.
        row.Close()
    End Sub

    <Fact>
    Public Sub SavedRecordIsReadBackWithItsHistoryRows()
        Dim row = EmployReader.ReadEmploy(Customers, AddRecord(Customers, "Name", "Before"))
        Value(row, "Name").SetValue("After", Nothing)
        ' Only Name was edited, so exactly one node with one edited field is reported.
        Assert.Equal("Name", row.GetEditedFieldsNodes().Single().Fields.Single().AccessField.DataField.ColumnName)
        row.Save()
        row.Close()

        Assert.Equal("After", Value(EmployReader.ReadEmploy(Customers, row.M4ID), "Name").StartValue)
        ' Two history rows in M4RecordID order, Before then After, so the first save of the record
        ' writes a history row as well as the update.
        Dim history = TestApp.Query("SELECT Name FROM AdbCustomersHistory WHERE M4ID = @M4ID ORDER BY M4RecordID", "@M4ID", DataType.GUIDData, row.M4ID)
        Assert.Equal({"Before", "After"}, history.Rows.Cast(Of DataRow).Select(Function(r) r("Name")))
    End Sub

    <Fact>
    Public Sub AValueEditedInOneOpenCopyOfARecordReachesTheOtherCopy()
        Dim id = AddRecord(Customers, "Name", "Twin")
        Dim first = EmployReader.ReadEmploy(Customers, id)
        Dim second = EmployReader.ReadEmploy(Customers, id)

        Value(first, "Name").SetValue("Twins", Nothing)

        ' The second copy shows the edit as its ValidatedValue before anything is saved; both
        ' copies are then closed.
        Assert.Equal("Twins", Value(second, "Name").ValidatedValue)
        first.Close()
        second.Close()
    End Sub

    ''' <summary>The lock another client took on the record, last alive six minutes ago (LockExpireMinutes is 10).</summary>
    Private Shared Sub LockByOtherSession(lockTable As String, id As Guid, otherSession As Guid, Optional adapter As DBInterface.IDBAdapter = Nothing)
        ' The lock row is written directly, with both dates six minutes before AppTime; that is
        ' less than the 10-minute expiry, so ClearExpiredLocks leaves the row in place and the
        ' refusals below take effect.
        Dim command As New DBInterface.DBCommand("INSERT INTO " & lockTable & " (M4ID, SessionID, Username, StartDate, AliveDate) VALUES (@M4ID, @SessionID, 'OTHER\user', @Alive, @Alive)")
        command.Parameters.Add(New DBInterface.Parameter With {.Name = "@M4ID", .DataType = DataType.GUIDData, .Value = id})
        command.Parameters.Add(New DBInterface.Parameter With {.Name = "@SessionID", .DataType = DataType.GUIDData, .Value = otherSession})
        command.Parameters.Add(New DBInterface.Parameter With {.Name = "@Alive", .DataType = DataType.DateTimeData, .Value = M4App.AppTime.AddMinutes(-6)})
        ' When an adapter is given, the insert runs on that connection, inside its open
        ' transaction.
        Call If(adapter, M4App.DBAdapter).Execute(command)
    End Sub

    <Fact>
    Public Sub LocksOfAnotherSessionAreRefusedAndOwnLockIsReleasedOnClose()
        Dim id = AddRecord(Customers, "Name", "Locked", "Pen")
        Dim otherSession = Guid.NewGuid()
        ' Counts only the edit lock rows of this record.
        Dim lockCount = Function() CInt(TestApp.Query("SELECT COUNT(*) AS N FROM M4EditLock WHERE M4ID = @M4ID", "@M4ID", DataType.GUIDData, id).Rows(0)("N"))
        LockByOtherSession("M4EditLock", id, otherSession)
        LockByOtherSession("M4OpenLock", id, otherSession)
        M4App.EditLockAdapter.ClearExpiredLocks()

        Dim refused = EmployReader.ReadEmploy(Customers, id)
        Value(refused, "Name").SetValue("Mine", Nothing)
        ' Editing a record that another session has locked gives a Foreign lock, and the row may
        ' not be saved.
        Assert.Equal(LockType.Foreign, refused.EditLockType)
        Assert.True(refused.ContainsNoSavingValidation())
        refused.Close()
        ' UseOpenLock is a setting on the shared node, so it is set only around the read that must
        ' throw and is reset after it.
        Customers.UseOpenLock = True
        Assert.Throws(Of RecordLockedException)(Sub() EmployReader.ReadEmploy(Customers, id))
        Customers.UseOpenLock = False
        ' Clearing the other session's locks lets the rest of the test take locks of its own.
        M4App.EditLockAdapter.ClearSessionLocks(otherSession)

        ' The other session's insert is not yet committed when this session finds no lock, so
        ' this session's insert waits for it and fails: the other session holds the lock.
        Dim definition = TestDB.NewDefinition()
        ' The second adapter uses the same schema over its own connection, so its transaction
        ' stays apart from this session's.
        definition.SchemaName = M4App.DBDefinition.SchemaName
        Dim other = M4App.GetDBAdapter(definition)
        other.BeginnTransaction()
        LockByOtherSession("M4EditLock", id, otherSession, other)
        ' The commit runs on another thread after 1000 ms, which gives GetOrSetLock time to start
        ' first; commit.Wait makes sure that transaction has ended before its locks are cleared.
        Dim commit = Threading.Tasks.Task.Delay(1000).ContinueWith(Sub(t) other.CommitTransaction())
        Assert.False(M4App.EditLockAdapter.GetOrSetLock(id).IsSelfLock)
        commit.Wait()
        M4App.EditLockAdapter.ClearSessionLocks(otherSession)

        Dim row = EmployReader.ReadEmploy(Customers, id)
        ' Row 0 of the first child node is the record's only item, Pen.
        Dim child = row.ChildNodes(0).Rows(0)
        Value(child, "Item").SetValue("Pencil", Nothing)
        ' The counted lock row is under the customer's M4ID, so editing the child locks the whole
        ' record, and closing the child removes that row even while the parent is still open.
        Assert.Equal(LockType.Self, child.EditLockType)
        Assert.Equal(1, lockCount())
        child.Close()
        Assert.Equal(0, lockCount())
        row.Close()
    End Sub

    <Fact>
    Public Sub ChildRecordIsAdded()
        Dim row = EmployReader.ReadEmploy(Customers, AddRecord(Customers, "Name", "Parent", "Pen"))

        ' The new child row is attached to the row that was read, and the parent's Save stores it
        ' next to the existing Pen.
        Value(New EmployRow(row, Customers.ChildNodes.First()), "Item").SetValue("Ink", Nothing)
        row.Save()
        row.Close()

        Assert.Equal({"Ink", "Pen"}, Items(EmployReader.ReadEmploy(Customers, row.M4ID)))
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhileAReferenceExistsAndAllowedAfter()
        ' A unique title keeps the reference and the selection value apart from categories made by
        ' other tests.
        Dim gold = "Gold " & Guid.NewGuid().ToString()
        Dim categoryID = AddRecord(Categories, "Title", gold)
        Dim customerID = AddRecord(Customers, "Name", "Buyer")
        Dim customer = EmployReader.ReadEmploy(Customers, customerID)
        ' The category is set by its title text, since Title is the list's value field.
        Value(customer, "Category").SetValue(gold, Nothing)
        customer.Save()
        customer.Close()
        Dim category = EmployReader.ReadEmploy(Categories, categoryID)

        ' The referring customer is named by its header field, Name, so the single reference reads
        ' Buyer.
        Assert.Equal({"Buyer"}, EmployReader.GetReferences(category, True).SelectionReferences.Select(Function(r) r.TargetRecord))
        EmployWriter.DeleteEmployRow(EmployReader.ReadEmploy(Customers, customerID))
        ' Once the customer is deleted, no reference is left, and deleting the category is
        ' allowed.
        Assert.Empty(EmployReader.GetReferences(category, True).SelectionReferences)

        category.Delete()
        Assert.Throws(Of RecordNotFoundException)(Sub() EmployReader.ReadEmploy(Categories, categoryID))
    End Sub

    <Fact>
    Public Sub ChangeHistoryListsTheOldValue()
        Dim row = Rename(AddRecord(Customers, "Name", "Old name"), "New name")

        ' The history is taken for the Name field of the record as it was read back after the
        ' rename.
        Dim history = EmployReader.ReadChangeHistory(row.Fields.Single(Function(f) f.AccessField.DataField.ColumnName = "Name"))

        ' Oldest first: the old name differs from the current value, and the new name does not.
        Assert.Equal({"Old name", "New name"}, history.Select(Function(h) h.ValueString))
        Assert.Equal({True, False}, history.Select(Function(h) h.DiffersFromCurrent))
    End Sub

    <Fact>
    Public Sub SearchWithAParameterReturnsTheMatchingRowsOnly()
        Dim tag = Guid.NewGuid().ToString()
        ' The tag suffix keeps these three names apart from records made by other tests and runs.
        For Each name In {"Ann ", "Anna ", "Bob "}
            AddRecord(Customers, "Name", name & tag)
        Next

        Dim result = Search(tag).Result

        Assert.Equal({"Ann " & tag, "Anna " & tag}, result.Rows.Cast(Of DataRow).Select(Function(r) r("Name")).OrderBy(Function(n) n))
        ' The same parameters again, one by one with open locks and joined with OR: the wildcard still
        ' applies and the open-lock condition does not widen the search to the oldest record, Bob.
        TestApp.Query("UPDATE AdbCustomers SET M4Date = @Date WHERE Name = @Name", "@Date", DataType.DateTimeData, #2000-01-01#, "@Name", DataType.StringData, "Bob " & tag)
        Dim again As New Search(Customers, Customers.SearchParameters) With {.ResultType = SearchResultType.EmployList, .UseOrForSearchParameters = True}
        Customers.UseOpenLock = True
        Try
            ' OneByOne with UseOrForSearchParameters and open locks must still give a first row
            ' from the wildcard match.
            Call New SearchReader With {.OneByOne = True}.ReadSearchResult(again)
        Finally
            Customers.UseOpenLock = False
        End Try
        Assert.StartsWith("Ann ", CStr(again.Result.Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub PermitAppliesWhenItsConditionHolds()
        Dim row = EmployReader.ReadEmploy(Customers, AddRecord(Customers, "Name", "Bea"))
        Dim permit As New Permit(Customers)
        With permit.AddCondition()
            .ParameterDataField = row.Fields.Single(Function(f) f.AccessField.DataField.ColumnName = "Name").AccessField.DataField
            .ComparisonType = ComparisonType.BiggerThan
            ' As text, "Bea" compares greater than "A", so the condition holds for this row.
            .ParameterValue = "A"
        End With

        Assert.True(permit.Applies(row))
        row.Close()
    End Sub

    <Fact>
    Public Sub SearchJoinsTheRecordThatARecordRefersTo()
        Dim tag = Guid.NewGuid().ToString()
        ' Index 2 is CustomersWithAddress, the third access node added in BuildModel.
        Dim withAddress = M4App.ClientAppModel.AccessModel.AccessModelNodes(2)
        Dim customer As New EmployRow(withAddress)
        Value(customer, "Name").SetValue("Resident " & tag, Nothing)
        ' The address row is created under the first child root node, Address, and is stored by
        ' the customer's Save.
        Value(New EmployRow(customer, withAddress.ChildRootNodes.First()), "City").SetValue("Town " & tag, Nothing)
        customer.Save()
        customer.Close()

        Dim search As New Search(withAddress, withAddress.SearchParameters) With {.ResultType = SearchResultType.EmployList}
        Call New SearchReader().ReadSearchResult(search)

        ' The joined city appears in the Address City column of the resident's row.
        Assert.Equal("Town " & tag, search.Result.Rows.Cast(Of DataRow).Single(Function(r) r("Name").Equals("Resident " & tag))("Address City"))
    End Sub

    <Fact>
    Public Sub SelectionListReturnsItsItemsInOrder()
        Dim tag = Guid.NewGuid().ToString()
        AddRecord(Categories, "Title", "Silver " & tag)
        AddRecord(Categories, "Title", "Bronze " & tag)

        ' Filtering by tag skips categories made by other tests; the header is the title, so it
        ' ends with the tag.
        Dim items = SelectionListReader.ReadSelectionList(M4App.ClientAppModel.SelectionModel.SelectionLists(0)).Where(Function(i) i.Header.EndsWith(tag))

        ' Bronze comes before Silver because the title is the order field, even though Silver was
        ' added first.
        Assert.Equal({"Bronze " & tag, "Silver " & tag}, items.Select(Function(i) i.Value))
    End Sub

    ''' <summary>The file dialog of the test: every save goes to a new temporary file.</summary>
    Public Class TempFileDialog
        Implements IFileDialog
        ''' <summary>
        ''' Shared between the two dialog methods: the save dialog records the path, and the open
        ''' dialog returns that same path.
        ''' </summary>
        Public Shared LastFile As String
        Public Function ShowSaveDialog(properties As FileDialogProperties) As String Implements IFileDialog.ShowSaveDialog
            ' GetTempFileName creates a new empty file on each call, so each export writes to its
            ' own file.
            LastFile = IO.Path.GetTempFileName()
            Return LastFile
        End Function
        Public Function ShowOpenDialog(properties As FileDialogProperties) As String Implements IFileDialog.ShowOpenDialog
            Return LastFile
        End Function
    End Class

    <Fact>
    Public Sub CsvAndXmlExportWriteTheRowsToTheChosenFile()
        Dim tag = Guid.NewGuid().ToString()
        AddRecord(Customers, "Name", "Ann " & tag)
        ' The dialog type is set before exporting, so both exports below save to temporary files.
        FileDialogView.ImplementationType = GetType(TempFileDialog)
        Dim search = Me.Search(tag)

        ' OpenInDefaultApp is False, so the exported file is not opened; the CSV export takes the
        ' whole search, while the XML export takes only its result table.
        Call New CSVExportAdapter With {.OpenInDefaultApp = False}.Export(search)
        Assert.Contains("Ann " & tag, IO.File.ReadAllText(TempFileDialog.LastFile))
        Call New XMLExportAdapter().Export(search.Result)
        ' The XML export writes each column value as an element named after its column.
        Assert.Contains("<Name>Ann " & tag & "</Name>", IO.File.ReadAllText(TempFileDialog.LastFile))
    End Sub

End Class
