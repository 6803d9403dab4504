''' <summary>The model tree's data part: editing the model and creating its tables on the test DB.</summary>
Public Class DataTreeTests

    ''' <summary>
    ''' Each test gets a fresh instance, so Register resets Confirm, ExpectErrors and LastReport
    ''' before it.
    ''' </summary>
    Public Sub New()
        TestFronts.Register()
    End Sub

    <Fact>
    Public Sub TreeAddsNodesAndFieldsToTheModelAndItsAccessAndSelectionLists()
        ' The access node and selection list exist before the view is built, so a field added
        ' through the tree must also reach them.
        Dim model As New AppModel
        Dim customers = model.DataModel.AddNewRootNode("CvtTreeCustomers")
        Dim modelNode = model.AccessModel.AddNewModelNode(customers)
        Dim selectionList = model.SelectionModel.AddNewSelectionList(customers)
        Dim view As New AppModelView(model)
        Dim customersView = view.DataModelView.DataRootNodeViews.Single

        ' The new root is a second root node. The child and field commands act on the Customers
        ' view taken before it.
        view.DataModelView.AddRootNodeCommand.Execute(Nothing)
        customersView.AddChildNodeCommand.Execute(Nothing)
        customersView.DataFieldsView.AddFieldCommand.Execute(Nothing)

        Assert.Equal(2, model.DataModel.DataRootNodes.Count)
        Dim child = Assert.Single(customers.ChildNodes)
        ' A new child node gets one ID field whose ParentNode chain leads back to customers: field
        ' to child, child to root.
        Assert.Same(customers, Assert.Single(customersView.ChildNodeViews(0).IDDataFieldsView.DataFieldViews).DataField.ParentNode.ParentNode)
        Dim field = Assert.Single(customers.Fields)
        ' The added field is mirrored into the access node and the selection list, and exactly one
        ' attached access field view exists for it.
        Assert.Contains(modelNode.Fields, Function(f) f.DataField Is field)
        Assert.Contains(selectionList.Fields, Function(f) f.DataField Is field)
        Assert.Single(view.AccessModelView.GetAttachedAccessFieldViews(field))
    End Sub

    <Fact>
    Public Sub EditorMovesANodesOwnFieldsButNotItsStandardOrIDFields()
        Dim page As New AppModelControlView(New TestComponent)
        page.NewCommand.Execute(Nothing)
        page.AppModelView.DataModelView.AddRootNodeCommand.Execute(Nothing)
        Dim rootView = page.AppModelView.DataModelView.DataRootNodeViews.Single
        rootView.AddChildNodeCommand.Execute(Nothing)
        rootView.DataFieldsView.AddFieldCommand.Execute(Nothing)
        ' Two own fields are added so that MoveDown on the first one has a place to go.
        rootView.DataFieldsView.AddFieldCommand.Execute(Nothing)

        ' Standard fields and a child's ID fields are fixed, so MoveDown is disabled for them;
        ' only own fields move.
        page.SelectedItemView = rootView.StandardFieldsView.DataFieldViews.First
        Assert.False(page.MoveDownCommand.IsEnabled)
        page.SelectedItemView = rootView.ChildNodeViews.Single.IDDataFieldsView.DataFieldViews.Single
        Assert.False(page.MoveDownCommand.IsEnabled)
        page.SelectedItemView = rootView.DataFieldsView.DataFieldViews.First
        page.MoveDownCommand.Execute(Nothing)
        Assert.Same(rootView.DataFieldsView.DataFieldViews.First.DataField, rootView.DataNode.Fields(1))
    End Sub

    <Fact>
    Public Sub FieldViewCreatesAndVerifiesColumnIndexAndForeignKeyThenDropsAColumn()
        ' Tables from an earlier run are dropped so creation starts from nothing. Orders goes
        ' first, as its foreign key refers to customers.
        TestFronts.DropTables("CvtOrders", "CvtCustomers")
        Dim model As New AppModel
        model.DataModel.ForeignKeyDeleteRule = ForeignKey.Cascade
        Dim customers = model.DataModel.AddNewRootNode("CvtCustomers")
        Dim orders = customers.AddNewChildNode("CvtOrders")
        orders.AddNewField("Amount").IndexType = IndexType.NotUnique
        Dim modelNode = model.AccessModel.AddNewModelNode(customers)
        Dim view As New AppModelView(model)
        Dim customersView = view.DataModelView.DataRootNodeViews.Single
        ' The customers table is created first, so the foreign key of the orders ID column has a
        ' table to refer to.
        customersView.StandardFieldsView.CreateDBObjects(New DBCreationOptions)
        Dim ordersView = customersView.ChildNodeViews.Single
        Dim idFieldView = ordersView.IDDataFieldsView.DataFieldViews.Single

        idFieldView.CreateDBObjectsCommand.Execute(Nothing)
        ' The report holds one table with one field. Its three messages, for column, index and
        ' foreign key, are joined by line breaks.
        Dim created = TestFronts.LastReport.TableReports.Single.FieldReports.Single.StatusMain
        Assert.Equal("Column added." & vbCrLf & "Index added." & vbCrLf & "Foreign key added.", created.Message)
        idFieldView.VerifyDBObjectsCommand.Execute(Nothing)
        Assert.Equal(DBStatus.Verified, idFieldView.DataField.StatusMain.Status)
        Assert.Equal("Column verified." & vbNewLine & "Index verified." & vbNewLine & "Foreign key verified.", idFieldView.DataField.StatusMain.Message)

        Dim amountView = ordersView.DataFieldsView.DataFieldViews.Single
        amountView.CreateDBObjectsCommand.Execute(Nothing)
        ' Cancel leaves the field in the model. DeleteAndDrop removes it from the model and from
        ' the access node's mirror of orders, and drops the column.
        TestFronts.DeleteAnswer = DeleteDBObjectDialogResult.Cancel
        amountView.DeleteCommand.Execute(Nothing)
        Assert.Single(orders.Fields)
        TestFronts.DeleteAnswer = DeleteDBObjectDialogResult.DeleteAndDrop
        amountView.DeleteCommand.Execute(Nothing)

        ' The delete dialog names the object as table name, dot, column name.
        Assert.Equal({"CvtOrders.Amount"}, TestFronts.LastDeleteData.ObjectsToDelete)
        Assert.Empty(orders.Fields)
        Assert.Empty(modelNode.ChildNodes.Single.Fields)
        Assert.False(M4App.DBAdapter.ColumnExists("CvtOrders", "Amount"))
    End Sub

    <Fact>
    Public Sub ComponentIsPastedIntoAnotherComponentButNotIntoItself()
        Dim model As New AppModel
        model.ComponentModel.AddNewDefinition("First")
        model.ComponentModel.AddNewDefinition("Second")
        Dim view As New AppModelView(model)
        Dim first = view.ComponentModelView.DefinitionViews(0), second = view.ComponentModelView.DefinitionViews(1)

        ' After a cut, pasting into the cut definition itself is disabled while another definition
        ' accepts it. The paste makes it a child definition of the target.
        first.CutDefinitionCommand.Execute(Nothing)
        Assert.False(first.PasteDefinitionCommand.IsEnabled)
        Assert.True(second.PasteDefinitionCommand.IsEnabled)
        second.PasteDefinitionCommand.Execute(Nothing)

        Assert.Same(first.Definition, second.Definition.Definitions.Single)
    End Sub

    <Fact>
    Public Sub ReportListsWhatARunCreatedAndNothingOnARunThatFindsAllValid()
        TestFronts.DropTables("CvtReport")
        Dim model As New AppModel
        model.DataModel.AddNewRootNode("CvtReport").AddNewField("Note")
        Dim view As New DataModelView(model.DataModel)

        view.CreateDBObjects()
        Dim table = TestFronts.LastReport.TableReports.Single
        Assert.Equal(DBReportType.Creation, TestFronts.LastReport.ReportType)
        Assert.Equal("CvtReport", table.TableName)
        Assert.Equal(DBStatus.Created, table.StatusMain.Status)
        Assert.Contains(table.FieldReports, Function(f) f.ColumnName = "Note" AndAlso f.StatusMain.Status = DBStatus.Created)

        ' The second run finds everything in place, and its report lists no tables, as only tables
        ' the run changed are listed.
        view.CreateDBObjects()
        Assert.Empty(TestFronts.LastReport.TableReports)
    End Sub

End Class
