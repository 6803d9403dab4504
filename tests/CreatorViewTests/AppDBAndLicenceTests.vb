Imports GALNOTIA.App
Imports GALNOTIA.DataAdapter
Imports M4CreatorView.AppDB
Imports M4CreatorView.License

''' <summary>The AppDB page and the licence page, on the system tables of the test DB.</summary>
Public Class AppDBAndLicenceTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the dialog fronts and the test DB are
    ''' registered before every test.
    ''' </summary>
    Public Sub New()
        TestFronts.Register()
    End Sub

    <Fact>
    Public Sub AppDBPageCreatesAndVerifiesTheSystemTables()
        Dim component As New TestComponent
        Dim page As New AppDBCreatorView(component)

        ' TestComponent.Run matches menu titles exactly, so both entries must have been added by
        ' the page's constructor.
        component.Run("Create tables and columns...")
        component.Run("Verify tables and columns...")

        For Each rootNode In M4App.AppModelDataNode.AppDataModel.DataRootNodes
            Assert.True(M4App.DBAdapter.TableExists(rootNode.TableName), rootNode.TableName)
        Next
        ' An empty list of table reports after verification means no table was found wrong after
        ' the create run.
        Assert.Equal(DBReportType.Verification, TestFronts.LastReport.ReportType)
        Assert.Empty(TestFronts.LastReport.TableReports)
    End Sub

    <Fact>
    Public Sub LicencePageListsRefusesRegistrationAndRemovesExpired()
        Dim listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim service As New M4ServiceStandIn.ServiceStandIn(address & "/")
        service.Start()
        M4App.AppSettings.ServiceAddress = address
        Dim expired As New License With {.LicenseID = Guid.NewGuid, .Title = "Cvt expired", .StartDate = #2020-01-01#, .EndDate = #2020-12-31#}
        Dim current As New License With {.LicenseID = Guid.NewGuid, .Title = "Cvt current", .StartDate = Today, .EndDate = Today.AddYears(1)}
        ' The expired licence goes straight into storage. The current one goes only into the file
        ' the open-dialog front returns, so adding it must read that file.
        LicenseDataAdapter.SaveLicense(expired)
        TestFronts.FileName = IO.Path.Combine(IO.Path.GetTempPath(), "CvtLicense.xml")
        Call New GALNOTIA.Tools.XMLSerializer(Of License)().WriteObjectToFile(TestFronts.FileName, current)
        Dim page As New LicenseControlView

        Assert.Contains(page.Licenses, Function(l) l.License.LicenseID = expired.LicenseID)
        page.AddLicenseCommand.Execute(Nothing)
        Dim added = page.Licenses.Single(Function(l) l.License.LicenseID = current.LicenseID)
        Assert.Equal("License not found on registration.", added.RegistrationStatusMessage)
        page.RemoveExpiredCommand.Execute(Nothing)

        Assert.DoesNotContain(page.Licenses, Function(l) l.License.LicenseID = expired.LicenseID)
        Assert.Contains(added, page.Licenses)
        ' The removal must reach storage, not just the page list. The current licence is deleted
        ' afterwards so later runs start without it.
        Dim stored = LicenseDataAdapter.ReadAllLicenses().Select(Function(l) l.LicenseID).ToList
        Assert.DoesNotContain(expired.LicenseID, stored)
        Assert.Contains(current.LicenseID, stored)
        LicenseDataAdapter.DeleteLicense(current.LicenseID)
        service.Stop()
    End Sub

End Class
