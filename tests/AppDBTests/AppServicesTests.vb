Imports GALNOTIA.App
Imports GALNOTIA.Service
Imports GALNOTIA.Tools

''' <summary>Sessions, licences, news, the log, voice call records, exception reports and user roles.</summary>
Public Class AppServicesTests

    ''' <summary>
    ''' xUnit runs this constructor before every test, since each test gets its own instance.
    ''' </summary>
    Public Sub New()
        TestApp.Start()
    End Sub

    <Fact>
    Public Sub OpenSessionsCountAsConnectedUsersAndCloseOneByOne()
        Dim first As New Session, second As New Session
        first.OpenSession()
        ' The count is taken before the second session opens, so the assertions hold however many
        ' sessions earlier tests left open.
        Dim others = SessionAdapter.GetNumberOfOtherSessions(first.SessionID)
        second.OpenSession()

        Assert.Equal(others + 1, SessionAdapter.GetNumberOfOtherSessions(first.SessionID))
        ' Opening a session also registers it with the test service, keyed by the SessionID text.
        Assert.True(TestApp.Service.Sessions.ContainsKey(second.SessionID.ToString()))

        second.CloseSession()
        Assert.Equal(others, SessionAdapter.GetNumberOfOtherSessions(first.SessionID))
        ' The count excludes only the session asked for: if others is 2, first sees 2 after second
        ' closes, while second's ID sees 3, the two plus first.
        Assert.Equal(others + 1, SessionAdapter.GetNumberOfOtherSessions(second.SessionID))
        Assert.False(TestApp.Service.Sessions.ContainsKey(second.SessionID.ToString()))
        ' A session whose service cannot be reached on close still leaves the connected users.
        Dim third As New Session
        third.OpenSession()
        ' The real address is kept so the Finally block puts it back even when closing throws;
        ' every later service call in the process reads this setting.
        Dim address = M4App.AppSettings.ServiceAddress
        M4App.AppSettings.ServiceAddress = "http://127.0.0.1:1"
        Try
            third.CloseSession()
        Finally
            M4App.AppSettings.ServiceAddress = address
        End Try
        ' Back at others: the third session no longer counts, although its service could not be
        ' reached on close.
        Assert.Equal(others, SessionAdapter.GetNumberOfOtherSessions(first.SessionID))
        first.CloseSession()
    End Sub

    ''' <summary>LicensingInfo keeps what it read for the process; a new check starts without it.</summary>
    Private Shared Function FreshLicensingInfo() As LicensingInfo
        ' Both private shared fields are reset by reflection, so LicensingInfo.Info reads again
        ' instead of returning what it read earlier; if a name does not match a field, GetField
        ' returns Nothing and SetValue throws NullReferenceException.
        For Each name In {"_EffectiveLicenses", "_LicensingInfo"}
            GetType(LicensingInfo).GetField(name, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        Return LicensingInfo.Info
    End Function

    <Fact>
    Public Sub WithoutValidLicencesTheProgramIsUnlicensed()
        ' The licence table is expected to hold no licence when this test starts.
        Dim noLicences = FreshLicensingInfo()
        Assert.True(noLicences.NoLicenses)
        Assert.False(noLicences.IsLicensed)

        ' The period runs from yesterday to tomorrow, which covers today, but the key text is not
        ' a valid key, so the licence must be counted as invalid with 0 licensed users.
        Dim license As New License With {.Title = "Test", .IssueDate = Today, .StartDate = Today.AddDays(-1), .EndDate = Today.AddDays(1), .NumberUsers = 5, .LicenseKey = "does not verify"}
        LicenseDataAdapter.SaveLicense(license)
        Try
            Dim unverified = FreshLicensingInfo()
            Assert.Equal(1, unverified.InvalidLicenses)
            Assert.Equal(0, unverified.LicensedUsers)
            Assert.False(unverified.IsLicensed)

            ' Single requires this to be the only effective licence stored.
            Dim stored = LicenseDataAdapter.ReadEffectiveLicenses().Single().License
            Assert.False(stored.IsUnaltered)
            Assert.False(stored.IsActive)
            ' The service refuses it as well.
            Assert.Equal(LicenseRegistrationStatus.NotFound, stored.ValidationResult.RegistrationStatus)
        Finally
            ' The licence is deleted in Finally, so a failed assertion does not leave it behind
            ' for later licence checks.
            LicenseDataAdapter.DeleteLicense(license.LicenseID)
        End Try
    End Sub

    <Fact>
    Public Sub NewsIsReadOnlyByUsersWithTheGroupsPermission()
        Dim model As New AppModel
        Dim staff = model.Roles.AddNewRole(model, "Staff")
        ' The root read permission is No, so the items can only be reached through the group's own
        ' Roles permission, which names Staff.
        model.NewsGroups.ReadPermission.PermissionType = RootPermissionType.No
        Dim group = model.NewsGroups.AddNewNewsGroup(model.NewsGroups, "Staff news")
        group.ReadPermission.PermissionType = PermissionType.Roles
        group.ReadPermission.PermissionRoles.Roles.Add(staff)
        Dim items As New List(Of News.NewsItem)
        For Each title In {"First", "Second"}
            ' Each item is saved under the group's Guid before any read, and is kept so it can be
            ' deleted at the end.
            Dim item As New News.NewsItem(True) With {.IsLoaded = True}
            item.Title = title
            item.NewsGroupID = group.Guid
            item.Message = "For staff"
            item.Save()
            items.Add(item)
        Next
        ' A serialized copy of the model serves the read without roles, so ReadNewsGroupIDs is
        ' taken from a separate object from the one read with Staff.
        Dim withoutRole = New XMLSerializer(Of AppModel)().Clone(model)

        ' UserRoles is shared by the whole application, so it is cleared before Staff is added,
        ' leaving Staff as the only role.
        M4App.UserRoles.Clear()
        M4App.UserRoles.Add(staff)
        Assert.Equal({"First", "Second"}, NewsDataAdapter.ReadNews(model.NewsGroups.ReadNewsGroupIDs, True).Select(Function(n) n.Title).OrderBy(Function(t) t))
        M4App.UserRoles.Clear()
        Assert.Empty(NewsDataAdapter.ReadNews(withoutRole.NewsGroups.ReadNewsGroupIDs, True))

        ' Both items are removed through the adapter, so the news table keeps no rows from this
        ' test.
        items.ForEach(AddressOf NewsDataAdapter.DeleteNewsItem)
        Assert.Empty(NewsDataAdapter.ReadNews(model.NewsGroups.ReadNewsGroupIDs, True))
    End Sub

    <Fact>
    Public Sub LoggedExceptionIsInM4Log()
        ' A fresh Guid in the message makes the log row unique, so Single finds exactly this
        ' entry.
        Dim message = "Logged " & Guid.NewGuid().ToString()

        LogManager.LogException(New InvalidOperationException(message))

        ' TestApp.Query takes its parameters as name, type and value triples.
        Dim rows = TestApp.Query("SELECT Severity, M4User FROM M4Log WHERE Message = @Message", "@Message", DataType.StringData, message).Rows
        Assert.Equal("Exception", rows.Cast(Of DataRow).Single()("Severity"))
        Assert.Equal(M4App.UserFullName, rows(0)("M4User"))
    End Sub

    <Fact>
    Public Sub VoiceCallIsWrittenWithItsTimes()
        ' CallState is set twice, through Outgoing to Established; the assertions below read
        ' EstablishDate.Value, so it must hold a time by then, while ClearDate is stored as
        ' DBNull.
        Dim voiceCall As New ConversationAdapter.VoiceCall With {.CallID = Guid.NewGuid().ToString(), .Bound = ConversationAdapter.BoundType.Outbound, .CallingNumber = "100", .CalledNumber = "200"}
        voiceCall.CallState = ConversationAdapter.CallState.Outgoing
        voiceCall.CallState = ConversationAdapter.CallState.Established

        VoiceDataAdapter.WriteVoiceCall(voiceCall)

        Dim row = TestApp.Query("SELECT * FROM M4VoiceCalls WHERE CallID = @CallID", "@CallID", DataType.StringData, voiceCall.CallID).Rows(0)
        ' The Outbound direction is expected to be stored as the integer 2.
        Assert.Equal(2, CInt(row("Bound")))
        Assert.Equal("200", row("CalledNumber"))
        ' Times are compared in whole seconds, with the in-memory time floored: a call established
        ' at 10:15:30.7 must read back as 36930 seconds.
        Assert.Equal(Math.Floor(voiceCall.EstablishDate.Value.TimeOfDay.TotalSeconds), CDate(row("EstablishDate")).TimeOfDay.TotalSeconds)
        Assert.Equal(DBNull.Value, row("ClearDate"))
    End Sub

    <Fact>
    Public Sub ExceptionReportReachesTheService()
        Dim message = "Report " & Guid.NewGuid().ToString()

        ' result.Exception false means the send reported no failure, and the test service keeps
        ' the text of every report it receives in ExceptionReports.
        Dim result = M4Adapter.SendException(New SendExceptionRequest With {.Message = message, .CreateDate = Now})

        Assert.False(result.Exception)
        Assert.Contains(TestApp.Service.ExceptionReports, Function(report) report.Contains(message))
    End Sub

    <Fact>
    Public Sub RolesReadByTheModelsGroupsDecidePermissions()
        ' Read and write permissions each name a single role, Readers and Writers, so the roles
        ' the group reader gives the user decide both permissions.
        Dim model As New AppModel With {.Title = "Roles", .AppModelKey = "RolesTest", .IsLife = True}
        Dim readers = model.Roles.AddNewRole(model, "Readers")
        model.AccessModel.ReadPermission.PermissionType = RootPermissionType.Roles
        model.AccessModel.ReadPermission.PermissionRoles.Roles.Add(readers)
        model.AccessModel.WritePermission.PermissionType = RootPermissionType.Roles
        model.AccessModel.WritePermission.PermissionRoles.Roles.Add(model.Roles.AddNewRole(model, "Writers"))
        Dim groupReader As New GroupReader.AppModelGroupReader
        Dim readerGroup As New UserGroup With {.Title = "Readers", .RoleKey = "Readers"}
        ' The current user's full name is the only member, and only of the Readers group; the
        ' Writers group has no members.
        readerGroup.AssignedUsers.Add(New GroupUser With {.LoginName = M4App.UserFullName})
        groupReader.AppModelGroups.UserGroups.Add(readerGroup)
        groupReader.AppModelGroups.UserGroups.Add(New UserGroup With {.Title = "Writers", .RoleKey = "Writers"})
        ' The model holds the group reader as its full type name plus a template object.
        model.GroupReader.CustomClass.ClassName = GetType(GroupReader.AppModelGroupReader).FullName
        model.GroupReader.Template = groupReader
        AppModelDataAdapter.SaveAppModel(model)
        M4App.AppSettings.AppModelKey = "RolesTest"

        M4App.LoadClientAppModel()
        ' The model is deleted right after loading, but the client model and UserRoles loaded from
        ' it stay in memory, and the assertions check them.
        AppModelDataAdapter.DeleteAppModel(model.Guid)

        ' Exactly one role key: the Writers group, having no members, adds none.
        Assert.Equal({"Readers"}, M4App.UserRoles.Select(Function(r) r.Key))
        Assert.True(M4App.ClientAppModel.AccessModel.ProcessPermission(ProcessType.Read))
        Assert.False(M4App.ClientAppModel.AccessModel.ProcessPermission(ProcessType.Write))
    End Sub

End Class
