''' <summary>
''' The MySQL adapter's jobs on the MariaDB test database, with the adapter loaded by
''' M4App.GetDBAdapter as the program loads it.
''' </summary>
Public Class MySqlAdapterTests

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so this adapter is fetched again for
    ''' every test from the test database definition.
    ''' </summary>
    Private ReadOnly db As IDBAdapter = M4App.GetDBAdapter(TestDB.UseTestDB())

    ''' <summary>
    ''' Drops only the tables that exist, in the order given. Callers name a child table before its
    ''' parent, so a foreign key never blocks the drop.
    ''' </summary>
    Private Sub DropTables(ParamArray names As String())
        For Each name In names
            If db.TableExists(name) Then db.DropTable(name)
        Next
    End Sub

    Private Shared Function AddField(node As DataNode, name As String, type As DataType, Optional index As IndexType = IndexType.None) As DataField
        Dim field = node.AddNewField(name)
        field.DataType = type
        field.IndexType = index
        Return field
    End Function

    ''' <summary>
    ''' The column is named after the foreign table plus M4ID; for example, AdtOwner gives
    ''' AdtOwnerM4ID, the column the join in the trigger test reads.
    ''' </summary>
    Private Shared Function AddIDField(node As DataNode, foreignNode As DataNode) As IDDataField
        Dim field As New IDDataField(node, foreignNode) With {.ColumnName = foreignNode.TableName & "M4ID", .DataType = DataType.GUIDData}
        node.IDFields.Add(field)
        Return field
    End Function

    ''' <summary>
    ''' On failure the message shows the actual result and its description, not just false.
    ''' </summary>
    Private Shared Sub AssertResult(expected As TestResultType, result As TestResult, what As String)
        Assert.True(result.Result = expected, what & ": " & result.Result.ToString() & " " & result.Description)
    End Sub

    ''' <summary>
    ''' Adds the columns and indexes of a node's main table (ID, standard and own fields) as the
    ''' Creator does, checking the verification before and after.
    ''' </summary>
    Private Shared Sub CreateColumns(node As DataNode)
        Dim fields As IEnumerable(Of DataField) = node.IDFields
        ' Only an M4Node gets the standard fields here, and only those not kept for the history
        ' table alone. ID fields come first and the node's own fields last.
        If node.DataNodeType = DataNodeType.M4Node Then fields = fields.Concat(node.StandardFields.Where(Function(f) Not f.IsHistoryTableOnly))
        For Each field In fields.Concat(node.Fields)
            ' Each column must be reported missing before it is added and passing after, so the
            ' verification is tested both ways.
            AssertResult(TestResultType.NotFound, DBObjectsAdapter.VerifyColumn(New ColumnData(field, False)), field.ColumnName)
            DBObjectsAdapter.AddColumn(field, False)
            field.SetCreatedColumnName(False)
            AssertResult(TestResultType.Passed, DBObjectsAdapter.VerifyColumn(New ColumnData(field, False)), field.ColumnName)
            ' A field with an index gets the same before-and-after check for that index.
            If field.IndexType <> IndexType.None Then
                AssertResult(TestResultType.NotFound, DBObjectsAdapter.VerifyIndex(field, False), field.ColumnName & " index")
                DBObjectsAdapter.AddIndex(field, False)
                AssertResult(TestResultType.Passed, DBObjectsAdapter.VerifyIndex(field, False), field.ColumnName & " index")
            End If
        Next
    End Sub

    Private Function Command(sql As String, ParamArray parameters As Object()) As DBCommand
        Dim result As New DBCommand(sql)
        ' Parameters come in threes: name, DataType and value. For example, @n, IntegerData, 1
        ' gives one parameter @n. A count that is not a multiple of three fails with an index out
        ' of range.
        For i = 0 To parameters.Length - 1 Step 3
            result.Parameters.Add(New Parameter With {.Name = CStr(parameters(i)), .DataType = CType(parameters(i + 1), DataType), .Value = parameters(i + 2)})
        Next
        Return result
    End Function

    <Fact>
    Public Sub TestPassesOnAGoodLoginAndFailsOnARefusedOne()
        ' Test reports a refused login as a NotPassed result with a fixed description rather than
        ' throwing. The second adapter comes from a definition with a wrong password.
        AssertResult(TestResultType.Passed, db.Test(), "good login")
        Dim refused = M4App.GetDBAdapter(TestDB.NewDefinition("wrong password")).Test()
        AssertResult(TestResultType.NotPassed, refused, "refused login")
        Assert.Equal("Open connection failed.", refused.Description)
    End Sub

    <Fact>
    Public Sub TableFromDataNodeFieldsIsCreatedVerifiedAlteredRenamedAndDropped()
        ' Clears tables left by an earlier run, child first.
        DropTables("AdtChild", "AdtParent")
        Dim model = New AppModel().DataModel
        Dim parent = model.AddNewRootNode("AdtParent")
        AddField(parent, "Code", DataType.StringData, IndexType.Unique)
        Dim child = model.AddNewRootNode("AdtChild")
        ' As an AuxiliaryNode, the child gets no standard fields from CreateColumns, only its own
        ' fields and its ID column.
        child.DataNodeType = DataNodeType.AuxiliaryNode
        ' Between them, the fields below cover every data type with defaults (fixed, system date,
        ' new GUID), unique and plain indexes, a length, and precision, so each kind of column
        ' definition is created and verified.
        AddField(child, "Nr", DataType.AutoIncrementData)
        Dim ref = CType(AddField(child, "Ref", DataType.GUIDData).DataProperties, GuidProperties)
        ref.NewGuidIsDefaultValueSetting = Types.ThreeStateType.Yes
        ref.NotNull = True
        Dim name = AddField(child, "Name", DataType.StringData, IndexType.Unique)
        CType(name.DataProperties, StringProperties).MaxLength = 50
        name.DefaultValue = "none"
        AddField(child, "Flag", DataType.BooleanData).DefaultValue = True
        AddField(child, "Qty", DataType.IntegerData, IndexType.NotUnique).DefaultValue = 7L
        Dim price = AddField(child, "Price", DataType.DecimalData)
        CType(price.DataProperties, DecimalProperties).MaxValue = 1000D
        CType(price.DataProperties, DecimalProperties).Decimals = 2
        price.DefaultValue = 12.5D
        CType(AddField(child, "At", DataType.DateTimeData).DataProperties, DateProperties).SystemDateIsDefaultValue = True
        AddField(child, "Day", DataType.DateData).DefaultValue = #2020-01-02#
        AddField(child, "Span", DataType.TimeData).DefaultValue = New TimeSpan(1, 30, 0)
        AddField(child, "Pic", DataType.ImagePathData)
        Dim idField = AddIDField(child, parent)
        idField.ForeignKeyDeleteDefinition = ForeignKeyDefinition.Cascade
        idField.ForeignKeyUpdateDefinition = ForeignKeyDefinition.Restricted

        ' The parent is created first, since the child's foreign key needs the referenced table to
        ' exist.
        CreateColumns(parent)
        CreateColumns(child)
        AssertResult(TestResultType.NotFound, DBObjectsAdapter.VerifyForeignKey(idField), "foreign key")
        DBObjectsAdapter.AddForeignKey(idField)
        AssertResult(TestResultType.Passed, DBObjectsAdapter.VerifyForeignKey(idField), "foreign key")

        ' Raising the length from 50 to 80 makes the existing column fail verification until
        ' AlterColumn widens it.
        CType(name.DataProperties, StringProperties).MaxLength = 80
        AssertResult(TestResultType.NotPassed, DBObjectsAdapter.VerifyColumn(New ColumnData(name, False)), "longer Name")
        DBObjectsAdapter.AlterColumn(name, False)
        AssertResult(TestResultType.Passed, DBObjectsAdapter.VerifyColumn(New ColumnData(name, False)), "altered Name")

        ' Changing ColumnName and calling RenameColumn must rename Name to Title rather than add a
        ' new column.
        name.ColumnName = "Title"
        db.RenameColumn(New ColumnData(name, False))
        Assert.True(db.ColumnExists("AdtChild", "Title") AndAlso Not db.ColumnExists("AdtChild", "Name"))
        AssertResult(TestResultType.Passed, DBObjectsAdapter.VerifyColumn(New ColumnData(name, False)), "renamed Name")

        ' Dropping the ID column must take its foreign key with it, so the key is then reported
        ' missing.
        DBObjectsAdapter.DropColumn(idField, False)
        Assert.False(db.ColumnExists("AdtChild", idField.ColumnName))
        AssertResult(TestResultType.NotFound, DBObjectsAdapter.VerifyForeignKey(idField), "dropped foreign key")
        DropTables("AdtChild", "AdtParent")
        Assert.False(db.TableExists("AdtChild"))
    End Sub

    <Fact>
    Public Sub IDFieldIsFilledFromNonM4IDColumnsByTriggerAndUpdate()
        DropTables("AdtItem", "AdtOwner")
        Dim model = New AppModel().DataModel
        Dim owner = model.AddNewRootNode("AdtOwner")
        owner.IsEditedOutsideM4Setting = Types.ThreeStateType.Yes
        AddField(owner, "Code", DataType.StringData)
        Dim item = model.AddNewRootNode("AdtItem")
        item.DataNodeType = DataNodeType.AuxiliaryNode
        AddField(item, "OwnerCode", DataType.StringData)
        Dim idField = AddIDField(item, owner)
        ' Links item to owner by Code = OwnerCode, so the item's M4ID column can be filled from
        ' those columns.
        idField.IDColumns.Add(New IDColumns With {.ParentIDColumn = "Code", .ChildIDColumn = "OwnerCode"})
        CreateColumns(owner)
        CreateColumns(item)

        ' Edited outside M4, the owner's M4ID gets a GUID trigger: it fills a missing M4ID and keeps a given one.
        Dim givenID = Guid.NewGuid()
        db.Execute(Command("INSERT INTO AdtOwner (M4ID, M4Date, M4User, Code) VALUES (@ID, NOW(), 'test', 'A')", "@ID", DataType.GUIDData, givenID))
        db.Execute("INSERT INTO AdtOwner (M4Date, M4User, Code) VALUES (NOW(), 'test', 'B')")
        Assert.Equal("A", db.GetTable(Command("SELECT Code FROM AdtOwner WHERE M4ID = @ID", "@ID", DataType.GUIDData, givenID)).Rows(0)(0))
        ' Owner B was inserted without an M4ID, so the trigger must have supplied one, leaving no
        ' owner row with a NULL M4ID.
        Assert.Equal(0, db.GetTable("SELECT * FROM AdtOwner WHERE M4ID IS NULL").Rows.Count)

        ' This item row is inserted before the trigger exists, so its AdtOwnerM4ID stays NULL
        ' until the update fills it from owner B, affecting exactly one row.
        db.Execute("INSERT INTO AdtItem (OwnerCode) VALUES ('B')")
        Assert.Equal(1, db.Execute(db.GetNonM4IDFieldUpdate(idField)))
        ' Once the trigger exists, a new item row gets its AdtOwnerM4ID at insert time.
        db.Execute(db.GetNonM4IDFieldTrigger(idField, "AdtItemInsert", TriggerType.Insert))
        Assert.True(db.TriggerExists("AdtItem", "AdtItemInsert"))
        db.Execute("INSERT INTO AdtItem (OwnerCode) VALUES ('A')")
        ' Joining on both M4ID and Code checks that each item got the M4ID of the owner whose Code
        ' matches its OwnerCode, giving A for the trigger row and B for the updated one.
        Dim joined = db.GetTable("SELECT o.Code FROM AdtItem i JOIN AdtOwner o ON o.M4ID = i.AdtOwnerM4ID AND o.Code = i.OwnerCode ORDER BY o.Code")
        Assert.Equal({"A", "B"}, joined.Rows.Cast(Of Data.DataRow).Select(Function(r) CStr(r(0))))
        DropTables("AdtItem", "AdtOwner")
    End Sub

    <Fact>
    Public Sub ExecuteAndGetTableBindTypedParameters()
        DropTables("AdtValues")
        ' A plain SQL table with one column per data type, using TINYINT(1) for the Boolean and
        ' CHAR(36) for a GUID's text form.
        db.Execute("CREATE TABLE AdtValues (b TINYINT(1), i BIGINT, d DECIMAL(10,2), dt DATETIME, dd DATE, t TIME, g CHAR(36), s NVARCHAR(50), p NVARCHAR(255))")
        Dim id = Guid.NewGuid()
        ' The time goes in as the string 01:30:00 with type TimeData, and the GUID as a Guid with
        ' GUIDData; all nine values must be stored by one insert.
        Dim inserted = db.Execute(Command("INSERT INTO AdtValues VALUES (@b, @i, @d, @dt, @dd, @t, @g, @s, @p)",
            "@b", DataType.BooleanData, True, "@i", DataType.IntegerData, 12345678901L, "@d", DataType.DecimalData, 12.34D,
            "@dt", DataType.DateTimeData, #2021-02-03 04:05:06#, "@dd", DataType.DateData, #2021-02-03#, "@t", DataType.TimeData, "01:30:00",
            "@g", DataType.GUIDData, id, "@s", DataType.StringData, "Grüße", "@p", DataType.ImagePathData, "img/a.png"))
        Assert.Equal(1, inserted)
        ' Filtering on the GUID and the time also checks that both types bind inside a WHERE;
        ' Single demands exactly one matching row.
        Dim row = db.GetTable(Command("SELECT * FROM AdtValues WHERE g = @g AND t = @t", "@g", DataType.GUIDData, id, "@t", DataType.TimeData, "01:30:00")).Rows.Cast(Of Data.DataRow).Single()
        ' Values are formatted explicitly, the decimal in the invariant culture, so the expected
        ' text holds under any system culture.
        Assert.Equal({"True", "12345678901", "12.34", "2021-02-03 04:05:06", "2021-02-03", "01:30:00", id.ToString(), "Grüße", "img/a.png"},
                     {CBool(row("b")).ToString(), row("i").ToString(), CDec(row("d")).ToString(Globalization.CultureInfo.InvariantCulture),
                      CDate(row("dt")).ToString("yyyy-MM-dd HH:mm:ss"), CDate(row("dd")).ToString("yyyy-MM-dd"), row("t").ToString(),
                      row("g").ToString(), CStr(row("s")), CStr(row("p"))})
        DropTables("AdtValues")
    End Sub

    <Fact>
    Public Sub StatementAndConnectionFailuresAreReportedApart()
        ' A failing statement raises DBExecutionException holding the command's text. A refused
        ' login on GetTable raises DBConnectionException, unlike Test, which returns a result
        ' instead.
        Dim statement = Assert.Throws(Of DBExecutionException)(Function() db.Execute("SELECT * FROM AdtNoSuchTable"))
        Assert.Equal("SELECT * FROM AdtNoSuchTable", statement.Command.CommandText)
        Assert.Throws(Of DBConnectionException)(Function() M4App.GetDBAdapter(TestDB.NewDefinition("wrong password")).GetTable("SELECT 1"))
    End Sub

    <Fact>
    Public Sub TransactionIsCommittedOrRolledBack()
        DropTables("AdtTrans")
        ' InnoDB is named because MySQL's MyISAM engine ignores transactions, and the rollback
        ' below would then keep the row.
        db.Execute("CREATE TABLE AdtTrans (n INT) ENGINE=InnoDB")
        db.BeginnTransaction()
        ' Only one transaction may be open at a time, so a second BeginnTransaction must throw.
        Assert.Throws(Of StandardException)(Sub() db.BeginnTransaction())
        db.Execute(Command("INSERT INTO AdtTrans VALUES (@n)", "@n", DataType.IntegerData, 1))
        ' The uncommitted row is already visible through db, which runs inside the transaction.
        Assert.Equal(1, db.GetTable("SELECT * FROM AdtTrans").Rows.Count)
        ' Commits through a second GetDBAdapter call for the test definition, which must reach the
        ' transaction that db began.
        M4App.GetDBAdapter(TestDB.UseTestDB()).CommitTransaction()
        db.BeginnTransaction()
        db.Execute(Command("INSERT INTO AdtTrans VALUES (@n)", "@n", DataType.IntegerData, 2))
        db.RollbackTransaction()
        ' After the rollback no transaction is open, so Commit must throw.
        Assert.Throws(Of StandardException)(Sub() db.CommitTransaction())
        ' Only the committed 1 remains; the rolled-back 2 is gone.
        Assert.Equal({1}, db.GetTable("SELECT n FROM AdtTrans").Rows.Cast(Of Data.DataRow).Select(Function(r) CInt(r(0))))
        DropTables("AdtTrans")
    End Sub

    <Fact>
    Public Sub ServerTimeFollowsTheServerClock()
        Dim server = CDate(db.GetTable("SELECT NOW()").Rows(0)(0))
        ' ServerTime must lie within three seconds of the server's NOW(), allowing for the time
        ' between the two calls.
        Assert.InRange((db.ServerTime - server).TotalSeconds, -3, 3)
    End Sub

End Class
