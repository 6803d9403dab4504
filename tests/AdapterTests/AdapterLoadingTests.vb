Imports System.Reflection
Imports GALNOTIA.Tools

''' <summary>
''' How the core finds the adapters, and what the MS SQL and Oracle adapters build without a server.
''' </summary>
Public Class AdapterLoadingTests

    ''' <summary>
    ''' Gives a test definition from TestDB.NewDefinition with its DBType set to the adapter wanted.
    ''' </summary>
    Private Shared Function Definition(type As ApplicationModel.DBType) As DBDefinition
        Dim result = TestDB.NewDefinition()
        result.DBType = type
        Return result
    End Function

    <Fact>
    Public Sub EachDBTypeLoadsItsAdapterOnceUntilTheDefinitionChanges()
        ' For each type, the adapter must be of the class that the definition's AdapterClass names
        ' and must hold that very definition. It must also stay cached until a setting of the
        ' definition changes.
        For Each type In {ApplicationModel.DBType.MySql, ApplicationModel.DBType.MsSQL, ApplicationModel.DBType.Oracle}
            Dim def = Definition(type)
            Dim adapter = M4App.GetDBAdapter(def)
            Assert.Equal(def.AdapterClass.ClassName, adapter.GetType().FullName)
            Assert.Same(def, adapter.DBDefinition)
            ' An unchanged definition must give back the same adapter object, not a new one.
            Assert.Same(adapter, M4App.GetDBAdapter(def))
            ' Changing any setting, here the server name, must make the next call build a new
            ' adapter, which is then the one cached.
            def.ServerName = "localhost"
            Dim rebuilt = M4App.GetDBAdapter(def)
            Assert.NotSame(adapter, rebuilt)
            Assert.Same(rebuilt, M4App.GetDBAdapter(def))
        Next
    End Sub

    <Fact>
    Public Sub ClassLoaderReportsAClassItCannotMake()
        ' An unknown class name must raise StandardException with the class name in its message.
        Dim ex = Assert.Throws(Of StandardException)(Function() New ClassLoader(Of IDBAdapter)().GetObject("M4MySqlAdapter.NoSuchAdapter"))
        Assert.Contains("M4MySqlAdapter.NoSuchAdapter", ex.Message)

        ' An assembly offered over plain http is refused, not downloaded and run.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/"
        listener.Stop()
        Using server As New Net.HttpListener
            server.Prefixes.Add(address)
            server.Start()
            ' The first request gets the bytes of this test assembly itself, so a throw cannot
            ' come from a missing or broken file.
            server.GetContextAsync().ContinueWith(Sub(request)
                                                      Dim bytes = IO.File.ReadAllBytes(GetType(AdapterLoadingTests).Assembly.Location)
                                                      request.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                      request.Result.Response.Close()
                                                  End Sub)
            Assert.Throws(Of StandardException)(Function() AssemblyLoader.LoadAssembly(address & "AdapterTests.dll"))
        End Using
    End Sub

    <Fact>
    Public Sub MsSqlAndOracleBuildTheirSql()
        Dim ms = M4App.GetDBAdapter(Definition(ApplicationModel.DBType.MsSQL))
        Dim ora = M4App.GetDBAdapter(Definition(ApplicationModel.DBType.Oracle))
        Dim values As New List(Of String) From {"a", "b", "c"}
        ' MS SQL's CONCAT takes all three arguments at once, while Oracle's CONCAT takes two, so
        ' a, b, c become CONCAT(CONCAT(a,b),c).
        Assert.Equal({"CONCAT(a,b,c)", "NEWID()", "GETDATE()"}, {ms.Concat(values), ms.NewGuid(), ms.SystemDate()})
        Assert.Equal({"CONCAT(CONCAT(a,b),c)", "SYS_GUID()", "SYSDATE"}, {ora.Concat(values), ora.NewGuid(), ora.SystemDate()})

        For Each adapter In {ms, ora}
            Dim previous = M4App.DBDefinition
            ' The model and the generated SQL are built with this adapter's definition as the
            ' app-wide one. Finally puts back the previous definition even when an assertion
            ' fails, so other tests keep theirs.
            M4App.DBDefinition = adapter.DBDefinition
            Try
                Dim model = New AppModel().DataModel
                Dim owner = model.AddNewRootNode("Owner")
                Dim item = model.AddNewRootNode("Item")
                Dim idField As New IDDataField(item, owner) With {.ColumnName = "OwnerM4ID"}
                item.IDFields.Add(idField)
                ' Ties each Item row to its Owner through Owner.Code = Item.OwnerCode, which the
                ' trigger and the update must join on.
                idField.IDColumns.Add(New IDColumns With {.ParentIDColumn = "Code", .ChildIDColumn = "OwnerCode"})
                ' Wraps a name in the adapter's own quote characters, so the same assertions hold
                ' for both dialects.
                Dim q = Function(name As String) adapter.LeftQuote & name & adapter.RightQuote
                Dim trigger = adapter.GetNonM4IDFieldTrigger(idField, "ItemInsert", TriggerType.Insert)
                Dim update = adapter.GetNonM4IDFieldUpdate(idField)
                Assert.StartsWith("CREATE TRIGGER ItemInsert", trigger)
                Assert.Contains(" INSERT", trigger)
                Assert.Contains("ON " & q("Item"), trigger)
                Assert.Contains(q("Owner") & "." & q("Code") & " = ", trigger)
                Assert.StartsWith("UPDATE " & q("Item"), update)
                Assert.Contains(q("Owner") & "." & q("Code") & " = " & q("Item") & "." & q("OwnerCode"), update)
                ' Only Item rows whose OwnerM4ID is still NULL may be updated; case is ignored, so
                ' IS NULL and Is NULL both match.
                Assert.EndsWith("WHERE " & q("Item") & "." & q("OwnerM4ID") & " Is NULL", update, StringComparison.OrdinalIgnoreCase)
            Finally
                M4App.DBDefinition = previous
            End Try
        Next
    End Sub

    Private Shared Function ParameterType(adapter As IDBAdapter, method As String, type As DataType, Optional size As Long = 0) As String
        ' Calls the adapter's non-public instance method by reflection with the data type and
        ' size, and returns the name of the parameter type it gives.
        Return adapter.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(adapter, {type, size}).ToString()
    End Function

    <Fact>
    Public Sub MsSqlAndOracleMapEveryDataTypeToAParameterType()
        Dim ms = M4App.GetDBAdapter(Definition(ApplicationModel.DBType.MsSQL))
        Dim ora = M4App.GetDBAdapter(Definition(ApplicationModel.DBType.Oracle))
        ' GetValues yields DataType's members sorted by value, and each expected list below holds
        ' one parameter type per member in that order. Both lists therefore need a new entry when
        ' DataType gains a member.
        Dim types = [Enum].GetValues(GetType(DataType)).Cast(Of DataType)()
        Assert.Equal({"BigInt", "UniqueIdentifier", "NVarChar", "Bit", "BigInt", "Decimal", "DateTime", "Date", "Time", "VarChar"},
                     types.Select(Function(t) ParameterType(ms, "GetMsDBType", t)))
        Assert.Equal({"Int64", "Raw", "NVarchar2", "Int16", "Int64", "Decimal", "Date", "Date", "IntervalDS", "NVarchar2"},
                     types.Select(Function(t) ParameterType(ora, "GetOraDBType", t)))
        ' A string size of 2001 makes Oracle's mapping Clob, whereas the size 0 used above gave
        ' NVarchar2.
        Assert.Equal("Clob", ParameterType(ora, "GetOraDBType", DataType.StringData, 2001))
    End Sub

End Class
