Imports GALNOTIA.Tools

''' <summary>The application model without a database: saving, validating values, deciding permissions.</summary>
Public Class AppModelTests

    ''' <summary>
    ''' Being a Shared constructor, it runs once before the first test of the class. The definition
    ''' it sets stays in the shared app state for every BuildModel call that follows.
    ''' </summary>
    Shared Sub New()
        ' String fields ask the adapter of the model's DB for its size limits; no connection is made.
        M4App.DBDefinition = TestDB.NewDefinition()
    End Sub

    ''' <summary>
    ''' Builds a model that touches each part the serializer writes. Read is granted only through
    ''' the Sales role, so the permission and round-trip tests can rely on that link.
    ''' </summary>
    Private Shared Function BuildModel() As AppModel
        Dim model As New AppModel With {.AppModelKey = "TestModel"}
        Dim customers = model.DataModel.AddNewRootNode("Customers")
        ' Adds one field per DataType member, named Col plus the member name. Tests find a field
        ' by its type with First, and the round trip expects 10 fields from this loop alone.
        For Each dataType As DataType In [Enum].GetValues(GetType(DataType))
            customers.AddNewField("Col" & dataType.ToString()).DataType = dataType
        Next
        Dim orders = customers.AddNewChildNode("Orders")
        orders.AddNewField("Amount").DataType = DataType.DecimalData
        model.SelectionModel.AddNewSelectionList(customers, "Customer list")
        Dim role = model.Roles.AddNewRole(model, "Sales")
        Dim accessNode = model.AccessModel.AddNewModelNode(customers, "Customers")
        Dim permit = accessNode.AddNewPermit("Sales only")
        ' Read is decided by roles: with PermissionTypeOnNoRoleMatch set to No, a user without the
        ' Sales role is refused.
        Dim readPermission = permit.AddNewPermission(ProcessType.Read)
        readPermission.PermissionType = PermissionType.Roles
        readPermission.PermissionRoles.Roles.Add(role)
        readPermission.PermissionTypeOnNoRoleMatch = RolePermissionType.No
        model.NewsGroups.AddNewNewsGroup(model.NewsGroups, "General")
        model.ComponentModel.AddNewDefinition("Customers")
        Return model
    End Function

    <Fact>
    Public Sub ModelGoesToXmlAndComesBackEqual()
        Dim serializer As New XMLSerializer(Of AppModel)
        Dim xml = serializer.GetXML(BuildModel())

        Dim copy = serializer.GetObject(xml)

        ' Comparing the copy's XML with the first XML checks the whole graph at once. The asserts
        ' after it check parts a textual match would not show, such as shared references.
        Assert.Equal(xml, serializer.GetXML(copy))
        Dim customers = copy.DataModel.GetRootNode("Customers")
        Assert.Equal(10, customers.Fields.Count)
        Assert.Equal(DataType.DecimalData, customers.ChildNodes(0).Fields(0).DataType)
        ' Same, not Equal: after reading back, the role inside the permission is the very object
        ' in Roles, so references between parts survive deserialization.
        Assert.Same(copy.Roles(0), copy.AccessModel.AccessModelNodes(0).Permits(0).Permissions(0).PermissionRoles.Roles(0))
    End Sub


    <Fact>
    Public Sub DataPropertiesAcceptValidAndRefuseInvalidValuesByDataType()
        Dim customers = BuildModel().DataModel.GetRootNode("Customers")
        ' Each entry pairs a value the field must accept with one it must refuse. The string case
        ' refuses 300 characters as over the size limit read from the adapter, and BooleanData
        ' accepts the string "1".
        Dim cases As New Dictionary(Of DataType, Object()) From {
            {DataType.IntegerData, {5L, "five"}},
            {DataType.DecimalData, {1.5D, "x"}},
            {DataType.BooleanData, {"1", "maybe"}},
            {DataType.DateData, {#2026-01-01#, "no date"}},
            {DataType.TimeData, {New TimeSpan(8, 30, 0), "later"}},
            {DataType.GUIDData, {Guid.NewGuid(), "not a guid"}},
            {DataType.StringData, {"text", New String("x"c, 300)}}}

        For Each item In cases
            Dim properties = customers.Fields.First(Function(f) f.DataType = item.Key).DataProperties
            Assert.True(properties.Validate(item.Value(0)).IsValid, item.Key.ToString() & " valid")
            Assert.False(properties.Validate(item.Value(1)).IsValid, item.Key.ToString() & " refused")
        Next
        ' A negative value with all its allowed decimals.
        Dim decimalField = customers.Fields.First(Function(f) f.DataType = DataType.DecimalData)
        ' MinValue is lowered to -10 so that -1.25 lies in range. The cast is needed because
        ' DataProperties is declared as the general type.
        CType(decimalField.DataProperties, DecimalProperties).MinValue = -10D
        Assert.True(decimalField.DataProperties.Validate(-1.25D).IsValid)
    End Sub

    <Fact>
    Public Sub ReadPermissionIsDecidedByTheUsersRoles()
        Dim model = BuildModel()
        Dim accessNode = model.AccessModel.AccessModelNodes(0)
        ' UserRoles is shared app state, so it is cleared first in case another test left a role
        ' in it.
        M4App.UserRoles.Clear()
        Assert.False(accessNode.ReadPermission())

        M4App.UserRoles.Add(model.Roles(0))

        Assert.True(accessNode.ReadPermission())

        ' A renamed role's new key is taken, and its old key is free again.
        Dim buyers = model.Roles.AddNewRole(model, "Buyers")
        ' Setting Key checks it against the other roles' keys. The rename frees Sales, so giving
        ' Buyers the key Sales afterwards must not throw.
        model.Roles(0).Key = "Sellers"
        Assert.Throws(Of ApplicationException)(Sub() buyers.Key = "Sellers")
        buyers.Key = "Sales"
    End Sub

    <Fact>
    Public Sub GroupReaderGivesTheRolesOfAnAssignedGroupAndOfItsChildGroups()
        Dim reader As New GroupReader.AppModelGroupReader
        Dim readers As New UserGroup With {.Title = "Readers", .RoleKey = "Readers"}
        Dim sales As New UserGroup With {.Title = "Sales", .RoleKey = "Sales"}
        sales.ChildGroups.Add(readers)
        sales.AssignedUsers.Add(New GroupUser With {.LoginName = "user"})
        ' The child group comes first in the list, where the user is not assigned to it.
        reader.AppModelGroups.UserGroups.Add(readers)
        reader.AppModelGroups.UserGroups.Add(sales)

        ' Sales comes before Readers although Readers is first in the list. The roles come from
        ' the group the user is assigned to and then from its child groups, not from list order.
        Assert.Equal({"Sales", "Readers"}, reader.GetRoles("user"))
    End Sub

    <Fact>
    Public Sub DBDefinitionPasswordIsStoredEncryptedAndReadBack()
        Dim serializer As New XMLSerializer(Of DBDefinition)
        Dim xml = serializer.GetXML(TestDB.NewDefinition("s3cret"))

        ' The password is written encrypted: the XML must not hold it in plain text, yet reading
        ' the XML back yields it again.
        Assert.DoesNotContain("s3cret", xml)
        Assert.Equal("s3cret", serializer.GetObject(xml).Password)
    End Sub

End Class
