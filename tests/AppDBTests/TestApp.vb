Imports GALNOTIA.DBInterface

''' <summary>
''' The program's state for the DB tests: a new, empty database of their own beside the test
''' database, the settings the programs ship, the service stand-in on loopback and the system
''' tables made from AppModelDataNode.xml.
''' </summary>
Public Module TestApp

    Public Service As M4ServiceStandIn.ServiceStandIn

    Public Sub Start()
        If Service IsNot Nothing Then Return
        Dim definition = TestDB.NewDefinition()
        ' The suffix keeps these tests apart from the test database itself: a schema named X
        ' becomes X_app.
        definition.SchemaName &= "_app"
        ' The adapter is built from a second, unchanged definition, so the DROP and CREATE below
        ' run over a connection to the existing test database rather than to the one they remove
        ' and make.
        Dim server = M4App.GetDBAdapter(TestDB.NewDefinition())
        ' The adapter's own identifier quotes wrap the schema name, so the statement uses the
        ' quoting of the database the adapter talks to.
        Dim schema = server.LeftQuote & definition.SchemaName & server.RightQuote
        ' Dropping first means each run starts from an empty database, whatever an earlier run
        ' left behind.
        server.Execute("DROP DATABASE IF EXISTS " & schema)
        server.Execute("CREATE DATABASE " & schema)
        ' The new definition is set only after its database exists, and before anything below
        ' touches M4App.
        M4App.DBDefinition = definition
        M4App.AppSettings.LockExpireMinutes = 10
        M4App.AppSettings.HistoryTableSuffix = "History"
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Service = New M4ServiceStandIn.ServiceStandIn($"http://127.0.0.1:{port}/")
        Service.Start()
        M4App.AppSettings.ServiceAddress = $"http://127.0.0.1:{port}"
        ' The tables are made last, once the definition, settings and service address are in
        ' place.
        CreateTables(M4App.AppModelDataNode.AppDataModel)
    End Sub

    ''' <summary>Every node of the model, parents before children.</summary>
    Public Function Nodes(dataModel As DataModel) As List(Of DataNode)
        ' This is a breadth-first walk. The list grows while it is read, and each node's children
        ' are appended after it. With root A, A's children B and C, and B's child D, the result is
        ' A, B, C, D. An empty model gives an empty list.
        Dim result As New List(Of DataNode)(dataModel.DataRootNodes)
        Dim i = 0
        While i < result.Count
            result.AddRange(result(i).ChildNodes)
            i += 1
        End While
        Return result
    End Function

    ''' <summary>The fields of a node's main or history table, as DataNode.FieldNames lists them.</summary>
    Public Function TableFields(node As DataNode, history As Boolean) As List(Of DataField)
        ' The order is ID fields, then standard fields (only on M4Node nodes), then the node's own
        ' fields.
        Dim fields As New List(Of DataField)(node.IDFields)
        If node.DataNodeType = DataNodeType.M4Node Then
            ' A history table leaves out the standard fields marked main-table-only, and a main
            ' table leaves out those marked history-table-only.
            fields.AddRange(node.StandardFields.Where(Function(f) If(history, Not f.IsMainTableOnly, Not f.IsHistoryTableOnly)))
        End If
        fields.AddRange(node.Fields)
        Return fields
    End Function

    Private Function Tables(node As DataNode) As Boolean()
        ' False stands for the main table and True for the history table. A node that writes no
        ' history gets only its main table.
        Return If(node.WriteHistory, {False, True}, {False})
    End Function

    Public Sub DropTables(dataModel As DataModel)
        Dim adapter = M4App.DBAdapter
        ' The walk is reversed so that children's tables go before their parents'. TableExists
        ' lets this run on a model whose tables were never made.
        For Each node In Enumerable.Reverse(Nodes(dataModel))
            For Each history In Tables(node)
                If adapter.TableExists(node.GetTableName(history)) Then adapter.DropTable(node.GetTableName(history))
            Next
        Next
    End Sub

    ''' <summary>Creates the columns, indexes and foreign keys that are missing, as the Creator's AppDB page does.</summary>
    Public Sub CreateTables(dataModel As DataModel)
        For Each node In Nodes(dataModel)
            For Each history In Tables(node)
                For Each field In TableFields(node, history)
                    ' Each step is checked before it is done, so running this again adds only what
                    ' is missing. A column that exists but differs is left as it is.
                    If DBObjectsAdapter.VerifyColumn(New ColumnData(field, history)).Result = TestResultType.NotFound Then DBObjectsAdapter.AddColumn(field, history)
                    If field.GetDBIndexType(history) <> IndexType.None AndAlso DBObjectsAdapter.VerifyIndex(field, history).Result = TestResultType.NotFound Then DBObjectsAdapter.AddIndex(field, history)
                    Dim idField = TryCast(field, IDDataField)
                    ' Foreign keys are made only on main tables. Parents come first in Nodes, so a
                    ' parent's table is there before its children's.
                    If Not history AndAlso idField IsNot Nothing AndAlso idField.HasForeignKey AndAlso DBObjectsAdapter.VerifyForeignKey(idField).Result = TestResultType.NotFound Then DBObjectsAdapter.AddForeignKey(idField)
                Next
            Next
        Next
    End Sub

    ''' <summary>What verification finds wrong: columns, indexes and foreign keys that are missing or differ.</summary>
    Public Function VerifyTables(dataModel As DataModel) As List(Of String)
        Dim problems As New List(Of String)
        For Each node In Nodes(dataModel)
            For Each history In Tables(node)
                For Each field In TableFields(node, history)
                    Dim name = node.GetTableName(history) & "." & field.ColumnName
                    Dim result = DBObjectsAdapter.VerifyColumn(New ColumnData(field, history))
                    ' Anything other than Passed is reported, so differing objects are listed as
                    ' well as missing ones. An empty list means everything matches.
                    If result.Result <> TestResultType.Passed Then problems.Add(name & ": " & result.Description)
                    If field.GetDBIndexType(history) <> IndexType.None Then
                        result = DBObjectsAdapter.VerifyIndex(field, history)
                        If result.Result <> TestResultType.Passed Then problems.Add(name & " index: " & result.Description)
                    End If
                    Dim idField = TryCast(field, IDDataField)
                    If Not history AndAlso idField IsNot Nothing AndAlso idField.HasForeignKey Then
                        result = DBObjectsAdapter.VerifyForeignKey(idField)
                        If result.Result <> TestResultType.Passed Then problems.Add(name & " foreign key: " & result.Description)
                    End If
                Next
            Next
        Next
        Return problems
    End Function

    ''' <summary>Runs SQL with parameters (name, type, value) on the selected DB.</summary>
    Public Function Query(sql As String, ParamArray parameters As Object()) As DataTable
        Dim command As New DBCommand(sql)
        ' The parameters come as flat triples. For example, Query(sql, "@ID", DataType.GUIDData,
        ' id) gives one parameter. Each step reads items i+1 and i+2, so the count must be a
        ' multiple of three.
        For i = 0 To parameters.Length - 1 Step 3
            command.Parameters.Add(New Parameter With {.Name = CStr(parameters(i)), .DataType = CType(parameters(i + 1), DataType), .Value = parameters(i + 2)})
        Next
        Return M4App.DBAdapter.GetTable(command)
    End Function

End Module
