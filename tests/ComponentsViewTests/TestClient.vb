Imports GALNOTIA.ConversationAdapter
Imports GALNOTIA.DBInterface
Imports M4ComponentsView.VoiceAdapter

''' <summary>
''' The client model of the tests on the test database: customers (CvCustomers: Name, Age, Phone;
''' child CvOrders: Item) and visits (CvVisits: Customer, picked from the customer list), tables made
''' anew by DBObjectsAdapter, the user's role granted every process, the message window and the
''' voice adapter registered as the program registers its own.
''' </summary>
Public Module TestClient

    ''' <summary>
    ''' These are set once by Start and shared by all tests. Model being set is the guard against
    ''' building it again.
    ''' </summary>
    Public Model As AppModel
    Public Customers As AccessModelNode
    Public Visits As AccessModelNode

    Public Sub Start()
        If Model IsNot Nothing Then Return
        TestDB.UseTestDB()
        M4App.AppSettings.LockExpireMinutes = 10
        ' Message windows are made as TestWindow, so no dialog waits for a user and tests can read
        ' LastMessage.
        MessageView.ImplementationTypeWindow = GetType(TestWindow)

        Model = New AppModel With {.AppModelKey = "CvTest"}
        ' This model writes no history, so only main tables are needed, and CreateTables below
        ' works on those alone.
        Model.DataModel.WriteHistory = False
        Dim customerData = Model.DataModel.AddNewRootNode("CvCustomers")
        ' Name is required, which is why CheckSave lists it for a new record.
        CType(customerData.AddNewField("Name").DataProperties, NullableDataProperties).NotNull = True
        customerData.AddNewField("Age").DataType = DataType.IntegerData
        customerData.AddNewField("Phone")
        customerData.AddNewChildNode("CvOrders").AddNewField("Item")
        Dim visitData = Model.DataModel.AddNewRootNode("CvVisits")
        visitData.AddNewField("Customer")
        ' The list's value field is Name, so a visit stores the picked customer's name, and the
        ' reference check finds the customer by it.
        Dim customerList = Model.SelectionModel.AddNewSelectionList(customerData, "Customer list")
        customerList.ValueField = customerData.Fields(0)
        customerList.AddNewSelectionField(customerData.Fields(0)).IsHeaderValue = True

        ' Fields are addressed by the position they were added in: 0 is Name and 2 is Phone.
        Customers = Model.AccessModel.AddNewModelNode(customerData, "Customers")
        Customers.Fields(0).IsHeaderField = True
        Customers.Fields(0).IsSearchResultField = True
        Customers.Fields(2).IsPhoneNumber = True
        Customers.Fields(2).IsPhoneSearchNumber = True
        Customers.ChildNodes.First().Fields(0).IsHeaderField = True
        ' The parameter searches Name with a multiple-character wildcard, so a pattern such as
        ' "Next *" matches several names.
        Dim nameParameter = Customers.AddSearchParameter("Name")
        nameParameter.ParameterDataField = customerData.Fields(0)
        nameParameter.UseWildcardMultiple = True
        Visits = Model.AccessModel.AddNewModelNode(visitData, "Visits")
        Visits.Fields(0).IsHeaderField = True
        Visits.Fields(0).SelectionList = customerList

        ' The role goes to the current user, and every listed permission is limited to Roles and
        ' granted to that role.
        Dim role = Model.Roles.AddNewRole(Model, "Clerk")
        M4App.UserRoles.Add(role)
        With Model.AccessModel
            For Each permission In { .ReadPermission, .WritePermission, .AddPermission, .DeletePermission, .ExportPermission, .HistoryPermission, .SearchPermission}
                permission.PermissionType = RootPermissionType.Roles
                permission.PermissionRoles.Roles.Add(role)
            Next
        End With
        ' The adapter is named by class name and by this assembly's file location, so the
        ' component model loads TestVoiceAdapter from the test assembly.
        Model.ComponentModel.VoiceAdapter.CustomClass.ClassName = GetType(TestVoiceAdapter).FullName
        Model.ComponentModel.VoiceAdapter.CustomClass.Library.FileName = GetType(TestVoiceAdapter).Assembly.Location
        M4App.ClientAppModel = Model

        ' Only the lock and voice-call tables of the system model are made. They are not dropped,
        ' so only their missing columns are added.
        CreateTables(M4App.AppModelDataNode.AppDataModel.DataRootNodes.Where(Function(node) {"M4EditLock", "M4OpenLock", "M4VoiceCalls"}.Contains(node.TableName)), False)
        ' The model's own tables are dropped and made again, so each run starts with them empty.
        CreateTables(Model.DataModel.DataRootNodes, True)
    End Sub

    ''' <summary>Adds the missing columns of the nodes' tables and their children's; dropped first if asked.</summary>
    Private Sub CreateTables(rootNodes As IEnumerable(Of DataRootNode), dropFirst As Boolean)
        Dim nodes As New List(Of DataNode)(rootNodes)
        ' The loop bound is never reached. It exits when i catches up with the growing list, after
        ' a breadth-first walk with parents before children.
        For i = 0 To Integer.MaxValue
            If i = nodes.Count Then Exit For
            nodes.AddRange(nodes(i).ChildNodes)
        Next
        If dropFirst Then
            ' Children's tables are dropped before their parents'.
            For Each node In Enumerable.Reverse(nodes)
                If M4App.DBAdapter.TableExists(node.TableName) Then M4App.DBAdapter.DropTable(node.TableName)
            Next
        End If
        For Each node In nodes
            Dim fields As New List(Of DataField)(node.IDFields)
            ' This uses the same field order as the main table in TestApp.TableFields.
            If node.DataNodeType = DataNodeType.M4Node Then fields.AddRange(node.StandardFields.Where(Function(field) Not field.IsHistoryTableOnly))
            fields.AddRange(node.Fields)
            For Each field In fields
                ' Only missing columns are added. No indexes or foreign keys are made here.
                If DBObjectsAdapter.VerifyColumn(New ColumnData(field, False)).Result = TestResultType.NotFound Then DBObjectsAdapter.AddColumn(field, False)
            Next
        Next
    End Sub

    ''' <summary>Stores a record through the core, as a saved form does, and returns it.</summary>
    Public Function AddRecord(node As AccessModelNode, ParamArray values As Object()) As EmployRow
        ' Values are given by field position, and Nothing skips a field so it stays null.
        ' AddRecord(Customers, name, Nothing, number) sets only Name and Phone.
        Dim row As New EmployRow(node)
        For i = 0 To values.Length - 1
            If values(i) IsNot Nothing Then row.Fields.Item(i).FieldValue.Value = values(i)
        Next
        row.Save()
        ' Closing after the save leaves no lock, while the returned row still carries its M4ID.
        row.Close()
        Return row
    End Function

    ''' <summary>Runs SQL with one GUID parameter @M4ID on the test database.</summary>
    Public Function Query(sql As String, M4ID As Guid) As DataTable
        Dim command As New DBCommand(sql)
        command.Parameters.Add(New Parameter With {.Name = "@M4ID", .DataType = DataType.GUIDData, .Value = M4ID})
        Return M4App.DBAdapter.GetTable(command)
    End Function

End Module

''' <summary>The message window the tests register: keeps the last message and answers Ok.</summary>
Public Class TestWindow
    Implements IMessageWindow

    ''' <summary>
    ''' The field is shared, so it holds the last message from any test. Every message is answered
    ''' Ok.
    ''' </summary>
    Public Shared LastMessage As MessageData

    Public Function Show(messageData As MessageData) As MessageResult Implements IMessageWindow.Show
        LastMessage = messageData
        Return MessageResult.Ok
    End Function
End Class

''' <summary>
''' A record component wired as 001's TreeEmployComponent wires its views: commons callbacks,
''' search events, commands on added views, and the edited-fields dialog on close, answered with
''' DialogAnswer.
''' </summary>
Public Class TestComponent

    Public ReadOnly Commons As New ComponentCommons
    Public ReadOnly Root As New ComponentView(Guid.NewGuid)
    Public WithEvents SearchView As SearchView
    Public Results As SearchResultView
    Public DialogAnswer As MessageResult
    ''' <summary>
    ''' This field stays Nothing until CloseEmploy meets an edited record.
    ''' </summary>
    Public AskedDialog As EditedFieldsDialogType?

    Public Sub New()
        ' The callbacks point back to this component, so views and the search view reach its
        ' handlers through Commons.
        Commons.AddEmploy = AddressOf AddEmploy
        Commons.CloseEmploy = AddressOf CloseEmploy
        ' CheckSave runs first, so a refused save throws before Save is tried.
        Commons.SaveEmploy = Sub(view)
                                 view.CheckSave()
                                 view.Save()
                             End Sub
        Commons.ReadEmploy = AddressOf ReadEmploy
        ' Views opened by search or by adding a record go under Root.
        SearchView = New SearchView(Customers, Commons) With {.ComponentView = Root}
    End Sub

    ''' <summary>Searches customers by name; a single hit opens directly.</summary>
    Public Function Open(name As String) As EmployView
        SearchView.SearchParameterViews(0).SearchParameterField.ParameterValue = name
        SearchView.OpenEmployList()
        ' Open relies on the name matching exactly one row, which OnSearched opens under Root.
        ' Last then returns the newest record view.
        Return Root.ChildItems.OfType(Of EmployView).Last()
    End Function

    Private Sub OnSearched(search As Search) Handles SearchView.EmployListOpened
        ' One row opens the record directly, more rows make a results view, and no rows do
        ' nothing.
        If search.Result.Rows.Count = 1 Then
            ReadEmploy(search.Result.Rows(0), search, Root)
        ElseIf search.Result.Rows.Count > 1 Then
            Results = New SearchResultView(Root, SearchView, search, Commons)
        End If
    End Sub

    Private Sub ReadEmploy(resultRow As DataRow, search As Search, parentView As ComponentView)
        Dim row = EmployReader.ReadEmploy(search.AccessModelNode, search.AccessModelNode.DataNode.DBAdapter.ConvertToGuid(resultRow("M4ID")))
        ' Going through Commons.AddEmploy gives read records the same commands and selection as
        ' added ones.
        Commons.AddEmploy.Invoke(parentView, New EmployView(parentView, row, search, Commons))
    End Sub

    ''' <summary>
    ''' This also handles the search view's own AddEmploy event, which is how a new record from
    ''' SearchView.AddRecord gets its commands.
    ''' </summary>
    Private Sub AddEmploy(parentView As ComponentView, addedView As ComponentView) Handles SearchView.AddEmploy
        AddCommands(addedView)
        addedView.IsSelected = True
    End Sub

    ''' <summary>
    ''' The method recurses over all child views. Each command is added only when it is missing, so
    ''' a second pass adds nothing twice. Only the record's root row gets the save command.
    ''' </summary>
    Private Sub AddCommands(view As ComponentView)
        Dim rowView = TryCast(view, EmployRowView)
        If rowView IsNot Nothing Then
            If Not rowView.NewChildCommandsAdded Then rowView.AddNewChildCommands()
            If rowView.IsEmploy AndAlso rowView.EmployView.SaveCommand Is Nothing Then rowView.EmployView.AddSaveCommand()
            If rowView.DeleteCommand Is Nothing Then rowView.AddDeleteCommand(Sub(parameter) DirectCast(parameter, EmployRowView).Delete())
        End If
        For Each child In view.ChildItems
            AddCommands(child)
        Next
    End Sub

    Private Function CloseEmploy(view As EmployView) As Boolean
        ' CheckClose can throw before anything else happens.
        view.CheckClose()
        ' The dialog is simulated only for an edited record under the EditedFieldsAsync setting.
        ' Cancel keeps the view open, Yes saves then closes, and any other answer closes without
        ' saving.
        If view.EmployRow.IsEmployEdited AndAlso Commons.SaveAndCloseDialogType = SaveAndCloseDialogType.EditedFieldsAsync Then
            AskedDialog = EditedFieldsDialogType.SaveAndClose
            view.EditedFieldsNodes = view.EmployRow.GetEditedFieldsNodes()
            If DialogAnswer = MessageResult.Cancel Then Return False
            If DialogAnswer = MessageResult.Yes Then Commons.SaveEmploy.Invoke(view)
        End If
        view.Close()
        Return True
    End Function

End Class

''' <summary>
''' The voice adapter the client model names in the tests: a simulated phone whose events reach
''' the view as in 001's VoiceTestAdapter, cleared calls written.
''' </summary>
Public Class TestVoiceAdapter
    Inherits EmployComponent
    Implements IVoiceAdapter

    Public Event NewCall(voiceCall As VoiceCall) Implements IVoiceAdapter.NewCall
    Public Event CallStateChanged(voiceCall As VoiceCall) Implements IVoiceAdapter.CallStateChanged
    Public Event CallCleared(voiceCall As VoiceCall) Implements IVoiceAdapter.CallCleared

    ''' <summary>
    ''' WithEvents lets the handlers below forward the phone's events to the view.
    ''' </summary>
    Public WithEvents Phone As New PhoneTestSystem
    ''' <summary>
    ''' This is the adapter's own number, which appears in the voice-call rows opposite the
    ''' customer's number.
    ''' </summary>
    Public ReadOnly View As New VoiceAdapterView("0123456")

    Public Sub MakeCall(callData As EmployCallData) Implements IVoiceAdapter.MakeCall
        ' The phone's integer ID is formatted in invariant culture, like the IDs the handlers
        ' pass, so the view finds this call data by the same key.
        callData.CallID = Phone.Dial(View.PhoneNumber, callData.Number).ToString(M4App.InvariantCulture)
        View.EmployCallData.Add(callData.CallID, callData)
    End Sub

    Private Sub OnIncoming(callID As Integer, callingNumber As String, calledNumber As String) Handles Phone.Incoming
        View.OnIncoming(callID.ToString(M4App.InvariantCulture), callingNumber, calledNumber)
    End Sub

    Private Sub OnOutgoing(callID As Integer, callingNumber As String, calledNumber As String) Handles Phone.Outgoing
        View.OnOutgoing(callID.ToString(M4App.InvariantCulture), callingNumber, calledNumber)
    End Sub

    Private Sub OnEstablished(callID As Integer) Handles Phone.Established
        View.OnEstablished(callID.ToString(M4App.InvariantCulture))
    End Sub

    Private Sub OnCleared(callID As Integer) Handles Phone.Cleared
        ' Each call cleared here is found afterwards as a row in M4VoiceCalls, as the voice-call
        ' test checks.
        View.OnCleared(callID.ToString(M4App.InvariantCulture), True)
    End Sub

End Class
