Imports GALNOTIA.DataAdapter

''' <summary>The model store page: new, save, list, open, copy, export, import and delete.</summary>
Public Class ModelStoreTests
    Implements IDisposable

    ''' <summary>
    ''' One component per test instance; Run finds the page's menu entries in it.
    ''' </summary>
    Private ReadOnly component As New TestComponent
    Private ReadOnly page As AppModelControlView

    Public Sub New()
        TestFronts.Register()
        page = New AppModelControlView(component)
    End Sub

    ''' <summary>A new model, titled for these tests, saved through the menu.</summary>
    Private Function NewSavedModel() As AppModel
        page.NewCommand.Execute(Nothing)
        ' The Cvt prefix marks the model for removal by Dispose.
        page.AppModelView.AppModel.Title = "Cvt " & page.AppModelView.AppModel.Title
        component.Run("Save")
        Return page.AppModelView.AppModel
    End Function

    ''' <summary>
    ''' SingleOrDefault gives Nothing when no listed entry has the model's Guid; the delete test
    ''' relies on that.
    ''' </summary>
    Private Function Info(model As AppModel) As AppModelInfo
        Return page.AppModelInfos.SingleOrDefault(Function(i) i.ID = model.Guid)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test and removes every stored model whose title starts with "Cvt ",
        ' copies included.
        For Each item In AppModelDataAdapter.ReadAppModelInfos().Where(Function(i) i.Title.StartsWith("Cvt "))
            AppModelDataAdapter.DeleteAppModel(item.ID)
        Next
    End Sub

    <Fact>
    Public Sub NewModelIsSavedListedAndReopenedOverAnOpenModel()
        Dim model = NewSavedModel()
        Assert.Equal(model.Title, Info(model).Title)

        page.NewCommand.Execute(Nothing)
        ' Opening replaces the new, unsaved model: the page keeps a single item, a fresh object
        ' read from storage.
        page.OpenAppModel(Info(model))

        Assert.NotSame(model, page.AppModelView.AppModel)
        Assert.Equal(model.Guid, page.AppModelView.AppModel.Guid)
        Assert.Equal(model.Title, page.AppModelView.AppModel.Title)
        Assert.Same(page.AppModelView, Assert.Single(page.Items))

        ' A close whose save fails keeps the model open with its change.
        page.AppModelView.AppModel.Title = "Cvt " & New String("x"c, 300)
        ' The 300-character title is expected to fail the save. ExpectErrors keeps the message
        ' front from throwing, so the close returns False and the change stays.
        TestFronts.ExpectErrors = True
        Assert.False(page.CloseAppModelOnAppClosing())
        Assert.True(page.AppModelIsChanged)
        Assert.Same(page.AppModelView, Assert.Single(page.Items))
    End Sub

    <Fact>
    Public Sub SaveCopyStoresTheModelUnderANewGuid()
        Dim model = NewSavedModel()
        Dim originalGuid = model.Guid

        component.Run("Save Copy")

        ' The original Guid stays listed, while the model in the page takes a new Guid and the "
        ' (Copy)" suffix. Info now finds the copy.
        Assert.NotNull(page.AppModelInfos.SingleOrDefault(Function(i) i.ID = originalGuid))
        Assert.Equal(model.Title, Info(model).Title)
        Assert.NotEqual(originalGuid, model.Guid)
        Assert.EndsWith(" (Copy)", model.Title)
    End Sub

    <Fact>
    Public Sub ExportedFileIsImportedAsUnsavedModel()
        Dim model = NewSavedModel()
        model.DataModel.AddNewRootNode("CvtExported")
        TestFronts.FileName = IO.Path.Combine(IO.Path.GetTempPath(), "CvtExport.xml")

        ' Export writes to TestFronts.FileName, and import reads the same path, since both dialog
        ' fronts return it.
        component.Run("Export to File...")
        page.ImportFileCommand.Execute(Nothing)

        Dim imported = page.AppModelView.AppModel
        Assert.NotSame(model, imported)
        Assert.Equal(model.Guid, imported.Guid)
        Assert.NotNull(imported.DataModel.GetRootNode("CvtExported"))
        Assert.False(page.AppModelFromDB)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheModelOnlyWhenConfirmed()
        Dim model = NewSavedModel()

        TestFronts.Confirm = False
        page.DeleteAppModel(Info(model))
        Assert.NotNull(Info(model))

        TestFronts.Confirm = True
        page.DeleteAppModel(Info(model))
        Assert.Null(Info(model))
    End Sub

End Class
