Imports GALNOTIA.Tools

''' <summary>The application database — system tables, the model store and the client model.</summary>
Public Class AppDatabaseTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so TestApp.Start runs before every
    ''' test method here.
    ''' </summary>
    Public Sub New()
        TestApp.Start()
    End Sub

    ''' <summary>
    ''' Builds an unsaved model whose data model has one root node, Things, with one field, Name;
    ''' the tests read that field back to show the node tree came through a save or an XML round
    ''' trip.
    ''' </summary>
    Private Shared Function NewModel(title As String, key As String, isLife As Boolean) As AppModel
        Dim model As New AppModel With {.Title = title, .AppModelKey = key, .IsLife = isLife}
        model.DataModel.AddNewRootNode("Things").AddNewField("Name")
        Return model
    End Function

    <Fact>
    Public Sub SystemTablesAreCreatedFromTheAppDataModelAndVerified()
        Dim dataModel = M4App.AppModelDataNode.AppDataModel
        ' These are the eight system tables expected after start-up, and VerifyTables must report
        ' no difference between them and the app data model.
        Dim tables = {"M4Licenses", "M4News", "M4AppModels", "M4Log", "M4Sessions", "M4EditLock", "M4OpenLock", "M4VoiceCalls"}

        Assert.All(tables, Sub(t) Assert.True(M4App.DBAdapter.TableExists(t), t))
        Assert.Empty(TestApp.VerifyTables(dataModel))
    End Sub

    <Fact>
    Public Sub ModelStoreSavesListsReadsAndDeletesModels()
        ' Both models share the key StoreTest so the listing can be filtered to them, and the
        ' final check can show that no model with that key is left.
        Dim first = NewModel("First", "StoreTest", False)
        Dim second = NewModel("Second", "StoreTest", True)
        AppModelDataAdapter.SaveAppModel(first)
        AppModelDataAdapter.SaveAppModel(second)
        ' The second model is saved again under the same Guid after renaming, so the listing must
        ' show its new title and still hold exactly two entries.
        second.Title = "Second, renamed"
        AppModelDataAdapter.SaveAppModel(second)

        Dim infos = AppModelDataAdapter.ReadAppModelInfos().Where(Function(i) i.AppModelKey = "StoreTest").ToList()
        Assert.Equal({"First", "Second, renamed"}, infos.Select(Function(i) i.Title).OrderBy(Function(t) t))
        Dim secondInfo = infos.Single(Function(i) i.ID = second.Guid)
        Assert.True(secondInfo.IsLife)
        Assert.Equal(M4App.UserFullName, secondInfo.LastUser)
        Dim read = AppModelDataAdapter.ReadAppModel(first.Guid)
        Assert.Equal("First", read.Title)
        Assert.Equal("Name", read.DataModel.GetRootNode("Things").Fields(0).ColumnName)

        ' After deletion, reading the Guid must throw RecordNotFoundException rather than return
        ' an empty model.
        AppModelDataAdapter.DeleteAppModel(second.Guid)
        AppModelDataAdapter.DeleteAppModel(first.Guid)
        Assert.DoesNotContain(AppModelDataAdapter.ReadAppModelInfos(), Function(i) i.AppModelKey = "StoreTest")
        Assert.Throws(Of RecordNotFoundException)(Sub() AppModelDataAdapter.ReadAppModel(first.Guid))
    End Sub

    <Fact>
    Public Sub ModelIsImportedFromXmlText()
        Dim model = NewModel("Exported", "ImportTest", False)
        ' The XML text is produced with the model's library info, and the ReadAppModel overload
        ' taking a string must rebuild the same Guid and node tree from it.
        Dim xml = New XMLSerializer(Of AppModel)().GetXML(model, model.LibraryInfo)

        Dim imported = AppModelDataAdapter.ReadAppModel(xml)

        Assert.Equal(model.Guid, imported.Guid)
        Assert.Equal("Name", imported.DataModel.GetRootNode("Things").Fields(0).ColumnName)
    End Sub

    <Fact>
    Public Sub ClientModelIsTheLiveModelOfTheAppModelKey()
        ' A draft and a live model share ClientTest, and a live model sits under another key, so
        ' the loaded client model has to be chosen by both key and IsLife.
        Dim draft = NewModel("Draft", "ClientTest", False)
        Dim life = NewModel("Life", "ClientTest", True)
        Dim other = NewModel("Other", "OtherKey", True)
        For Each model In {draft, life, other}
            AppModelDataAdapter.SaveAppModel(model)
        Next
        M4App.AppSettings.AppModelKey = "ClientTest"

        M4App.LoadClientAppModel()

        Assert.Equal(life.Guid, M4App.ClientAppModel.Guid)
        For Each model In {draft, life, other}
            AppModelDataAdapter.DeleteAppModel(model.Guid)
        Next
        ' With every model under the key deleted, loading the client model throws
        ' StandardException.
        Assert.Throws(Of Exceptions.StandardException)(Sub() M4App.LoadClientAppModel())
    End Sub

End Class
