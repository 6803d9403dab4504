' Holds application-wide state in shared members: settings read from XML files found through a
' relative "Settings" path, per-user settings and DB definitions stored as XML text in
' My.Settings, the selected DB definition with a cache of DB adapters, and the loaded client
' application model with the current user's roles. Most members build their value on first access
' and keep it for the life of the process. GetDBAdapter finds definitions in AppSettings first and
' then in the user definitions, creates adapters by reflection, and rebuilds one after its
' definition reports a change. CompleteDBDefinitions is a live list kept in step with the user
' definition collection and with each user definition's IsCompleteChanged event.
Imports GALNOTIA.DataAdapter
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Tools

Public Class M4App

#Region "Members"

    ''' <summary>
    ''' Adapter cache keyed by DBDefinition.Guid and shared by the whole process. Only
    ''' GetDBAdapter(DBDefinition) adds or removes entries, so each definition has at most one
    ''' cached adapter at a time.
    ''' </summary>
    Private Shared dbAdapters As Dictionary(Of System.Guid, IDBAdapter) = New Dictionary(Of System.Guid, IDBAdapter)()

#End Region 'Members

#Region "Properties"

    Private Shared _Session As GALNOTIA.App.Session
    ''' <summary>
    ''' Created on first read and never replaced afterwards, so every caller works with the same
    ''' Session instance.
    ''' </summary>
    Public Shared ReadOnly Property Session As GALNOTIA.App.Session
        Get
            If _Session Is Nothing Then
                _Session = New GALNOTIA.App.Session
            End If
            Return _Session
        End Get
    End Property
    Public Shared Property ClientAppModel As ApplicationModel.AppModel

    ''' <summary>
    ''' Reads the newest live model stored under AppSettings.AppModelKey from the selected DB into
    ''' ClientAppModel, and the user's roles from its group reader into UserRoles.
    ''' </summary>
    Public Shared Sub LoadClientAppModel()
        ' Uses the first info, in the order ReadAppModelInfos returns them, that is marked live
        ' and has the configured key. If none match, the method throws before ClientAppModel or
        ' UserRoles are changed.
        Dim info = AppModelDataAdapter.ReadAppModelInfos().FirstOrDefault(Function(i) i.IsLife AndAlso i.AppModelKey = AppSettings.AppModelKey)
        If info Is Nothing Then Throw New Exceptions.StandardException("No live application model found. AppModelKey: " & AppSettings.AppModelKey)
        ClientAppModel = AppModelDataAdapter.ReadAppModel(info.ID)

        ' The roles are cleared before the group reader check. A model without a group reader
        ' therefore leaves the user with no roles, rather than with the roles of a model loaded
        ' earlier.
        UserRoles.Clear()
        If ClientAppModel.GroupReaderObject Is Nothing Then Exit Sub
        For Each roleKey In ClientAppModel.GroupReaderObject.GetRoles(UserFullName)
            ' Role keys from the group reader that the model does not define are skipped without
            ' an error.
            Dim role = ClientAppModel.Roles.GetRole(roleKey)
            If role IsNot Nothing Then UserRoles.Add(role)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing until a DBDefinition has been selected. Otherwise it goes through the cache,
    ''' so repeated reads return the same adapter until the definition changes.
    ''' </summary>
    Public Shared ReadOnly Property DBAdapter() As IDBAdapter
        Get
            If _DBDefinition Is Nothing Then Return Nothing
            Return GetDBAdapter(DBDefinition)
        End Get
    End Property

    ''' <summary>
    ''' Resolves a key to a definition and then uses the definition overload. A cache hit on the key
    ''' is returned straight away, without checking HasChangedAfterAdapterCreation. Definitions in
    ''' AppSettings are preferred over user definitions that have the same Guid.
    ''' </summary>
    Public Shared Function GetDBAdapter(ByVal key As System.Guid) As IDBAdapter
        If dbAdapters.ContainsKey(key) Then
            Return dbAdapters(key)
        Else
            Dim definition As ApplicationModel.DBDefinition = M4App.AppSettings.DBDefinitions.DBDefinition(key)
            If definition Is Nothing Then
                definition = UserDBDefinitions.DBDefinition(key)
            End If

            If definition Is Nothing Then
                Throw New Exceptions.StandardException("DB not found.", "DB key: " & key.ToString())
            End If

            Return GetDBAdapter(definition)
        End If
    End Function

    Public Shared Function GetDBAdapter(ByVal dbDefinition As ApplicationModel.DBDefinition) As IDBAdapter
        If dbDefinition Is Nothing Then Throw New ArgumentNullException("dbDefinition")

        ' A cached adapter whose definition was edited after the adapter was built is dropped, so
        ' the branch below builds a new one from the current definition.
        If dbAdapters.ContainsKey(dbDefinition.Guid) AndAlso dbDefinition.HasChangedAfterAdapterCreation Then
            'remove an invalid adapter instance
            dbAdapters.Remove(dbDefinition.Guid)
        End If

        If dbAdapters.ContainsKey(dbDefinition.Guid) Then
            Return dbAdapters(dbDefinition.Guid)
        Else
            Dim loader As ClassLoader(Of IDBAdapter) = New ClassLoader(Of IDBAdapter)()
            ' The adapter class is instantiated by reflection through ClassLoader, so any failure
            ' to load the assembly or create the class reaches the caller as a StandardException.
            Dim adapter As IDBAdapter = loader.GetObject(dbDefinition.AdapterClass)
            adapter.DBDefinition = dbDefinition
            ' The new adapter holds the definition's current state, so it stays cached until the
            ' next relevant edit.
            dbDefinition.HasChangedAfterAdapterCreation = False
            ' This guard keeps Dictionary.Add from throwing if an entry for this Guid is already
            ' present.
            If Not dbAdapters.ContainsKey(dbDefinition.Guid) Then
                dbAdapters.Add(dbDefinition.Guid, adapter)
            End If
            Return adapter
        End If
    End Function

    Private Shared _DBDefinition As ApplicationModel.DBDefinition
    Public Shared Property DBDefinition() As ApplicationModel.DBDefinition
        Get
            Return _DBDefinition
        End Get
        Set(ByVal value As ApplicationModel.DBDefinition)
            ' The comparison is by reference, so assigning the same instance again does not raise
            ' DBDefinitionChanged. Assigning an equal but different instance does raise it.
            If value Is _DBDefinition Then Exit Property
            _DBDefinition = value
            RaiseEvent DBDefinitionChanged()
        End Set
    End Property

    Public Delegate Sub DBDefinitionChangedEventHandler()
    Public Shared Event DBDefinitionChanged As DBDefinitionChangedEventHandler

    Private Shared _CompleteDBDefinitions As ObjectModel.ObservableCollection(Of ApplicationModel.DBDefinition)
    ''' <summary>
    ''' Built once, on first access, from the complete definitions of AppSettings and of the user.
    ''' After that it is maintained only by the two event handlers below. AppSettings definitions
    ''' get no IsCompleteChanged handler, so a later change to their completeness is not reflected
    ''' here.
    ''' </summary>
    Public Shared ReadOnly Property CompleteDBDefinitions As ObjectModel.ObservableCollection(Of ApplicationModel.DBDefinition)
        Get

            If _CompleteDBDefinitions Is Nothing Then
                _CompleteDBDefinitions = New ObjectModel.ObservableCollection(Of ApplicationModel.DBDefinition)

                'Add all AppSettings DBDefinitions
                For Each appDefinition As ApplicationModel.DBDefinition In AppSettings.DBDefinitions.Items
                    If appDefinition.IsComplete Then
                        _CompleteDBDefinitions.Add(appDefinition)
                    End If
                Next

                'Add all UserDBDefinitions
                For Each userDefinition As ApplicationModel.DBDefinition In UserDBDefinitions.Items
                    If userDefinition.IsComplete Then
                        _CompleteDBDefinitions.Add(userDefinition)
                    End If
                    ' The handler is attached to every user definition, complete or not, so a
                    ' definition that becomes complete later still joins the list.
                    AddHandler userDefinition.IsCompleteChanged, AddressOf OnDBDefinitionIsCompleteChanged
                Next
            End If

            Return _CompleteDBDefinitions
        End Get
    End Property


    Private Shared _EditLockAdapter As LockAdapter
    Public Shared ReadOnly Property EditLockAdapter() As LockAdapter
        Get
            If _EditLockAdapter Is Nothing Then
                ' The edit and open lock adapters differ only in the lock table they are built on.
                ' Both are created on first use.
                _EditLockAdapter = New LockAdapter(LockTable.M4EditLock)
            End If
            Return _EditLockAdapter
        End Get
    End Property

    Private Shared _OpenLockAdapter As LockAdapter
    Public Shared ReadOnly Property OpenLockAdapter() As LockAdapter
        Get
            If _OpenLockAdapter Is Nothing Then
                _OpenLockAdapter = New LockAdapter(LockTable.M4OpenLock)
            End If
            Return _OpenLockAdapter
        End Get
    End Property

    Private Shared _AppProperties As ApplicationModel.AppProperties
    Public Shared ReadOnly Property AppProperties() As ApplicationModel.AppProperties
        Get
            If _AppProperties Is Nothing Then
                _AppProperties = New ApplicationModel.AppProperties
            End If
            Return _AppProperties
        End Get
    End Property

    Private Shared _AppModelDataNode As ApplicationModel.AppModelDataNode
    Public Shared ReadOnly Property AppModelDataNode As ApplicationModel.AppModelDataNode
        Get
            If _AppModelDataNode Is Nothing Then
                Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.AppModelDataNode)
                Try
                    ' A missing file only logs a warning and leaves an empty AppModelDataNode in
                    ' place. Any other error is rethrown with the field still Nothing, so the next
                    ' read attempts the load again.
                    _AppModelDataNode = xmlSerializer.GetObjectFromFile("AppModelDataNode.xml", "Settings", PathType.Relative)
                Catch ex As Exception
                    If TypeOf ex Is IO.FileNotFoundException Then
                        LogManager.LogWarning("AppModelDataNode.xml not found.")
                    Else
                        Throw
                    End If
                End Try
                If _AppModelDataNode Is Nothing Then
                    _AppModelDataNode = New ApplicationModel.AppModelDataNode
                End If
            End If
            Return _AppModelDataNode
        End Get
    End Property


    Private Shared _StandardDataFields As ApplicationModel.StandardDataFields
    Public Shared ReadOnly Property StandardDataFields As ApplicationModel.StandardDataFields
        Get
            If _StandardDataFields Is Nothing Then
                Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.StandardDataFields)
                Try
                    ' The same rules apply here: a missing file gives an empty StandardDataFields,
                    ' and any other error propagates and leaves the field unset so a later read
                    ' retries.
                    _StandardDataFields = xmlSerializer.GetObjectFromFile("StandardDataFields.xml", "Settings", PathType.Relative)
                Catch ex As Exception
                    If TypeOf ex Is IO.FileNotFoundException Then
                        LogManager.LogWarning("StandardDataFields.xml not found.")
                    Else
                        Throw
                    End If
                End Try
                If _StandardDataFields Is Nothing Then
                    _StandardDataFields = New ApplicationModel.StandardDataFields
                End If
            End If
            Return _StandardDataFields
        End Get
    End Property


    Private Shared _AppSettings As ApplicationModel.AppSettings
    Public Shared ReadOnly Property AppSettings() As ApplicationModel.AppSettings
        Get
            If _AppSettings Is Nothing Then
                Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.AppSettings)
                Try
                    ' Unlike the two files above, every read error is only logged here. The
                    ' Finally block then falls back to default AppSettings, so this getter never
                    ' returns Nothing and never throws because of the file.
                    _AppSettings = xmlSerializer.GetObjectFromFile("AppSettings.xml", "Settings", PathType.Relative)
                Catch ex As Exception
                    LogManager.LogException("Exception reading AppSettings.xml.", ex)
                Finally
                    If _AppSettings Is Nothing Then
                        _AppSettings = New ApplicationModel.AppSettings
                        LogManager.LogInfo("New AppSettings created.")
                    End If
                End Try
            End If
            Return _AppSettings
        End Get
    End Property

    Public Shared ReadOnly Property AppTime() As Date
        Get
            ' When UseServerDate is set, DBAdapter is used without a Nothing check, so a
            ' DBDefinition must already be selected before AppTime is read.
            If AppSettings.UseServerDate Then
                Return DBAdapter.ServerTime
            Else
                Return Now
            End If
        End Get
    End Property

    Private Shared _LanguageFiles As ApplicationModel.LanguageFiles
    Public Shared ReadOnly Property LanguageFiles() As ApplicationModel.LanguageFiles
        Get
            Dim xmlSerializer = New Tools.XMLSerializer(Of ApplicationModel.LanguageFiles)
            If _LanguageFiles Is Nothing Then
                Try
                    ' A missing Languages.xml is logged as info and other errors as exceptions.
                    ' Both cases end with an empty LanguageFiles that is cached, so there is no
                    ' retry until the process restarts.
                    _LanguageFiles = xmlSerializer.GetObjectFromFile("Languages.xml", "Settings", PathType.Relative)
                Catch ex As Exception
                    If TypeOf ex Is IO.FileNotFoundException Then
                        LogManager.LogInfo("Languages.xml not found.")
                    Else
                        LogManager.LogException(ex)
                    End If
                    _LanguageFiles = New ApplicationModel.LanguageFiles
                End Try
            End If
            Return _LanguageFiles
        End Get
    End Property

    Public Shared ReadOnly Property InvariantCulture As System.Globalization.CultureInfo
        Get
            Return System.Globalization.CultureInfo.InvariantCulture
        End Get
    End Property

    Public Shared ReadOnly Property CurrentCulture As System.Globalization.CultureInfo
        Get
            Return System.Globalization.CultureInfo.CurrentCulture
        End Get
    End Property

    Public Shared ReadOnly Property Is12HourClockCulture As Boolean
        Get
            ' A capital "H" marks a 24-hour pattern. For example, "HH:mm" gives False and "h:mm
            ' tt" gives True. Any pattern without "H" counts as 12-hour.
            If Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Contains("H") Then Return False
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property UserName As String
        Get
            ' In Visual Basic, Nothing compares equal to "", so an unset CustomUserName also falls
            ' back to the Windows account name. DomainName below behaves the same way.
            If UserSettings.CustomUserName = "" Then
                Return Environment.UserName
            Else
                Return UserSettings.CustomUserName
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DomainName As String
        Get
            If UserSettings.CustomDomainName = "" Then
                Return Environment.UserDomainName
            Else
                Return UserSettings.CustomDomainName
            End If
        End Get
    End Property

    Public Shared ReadOnly Property UserFullName() As String
        Get
            Return DomainName & "\" & UserName
        End Get
    End Property

    Private Shared Function GetSettings(key As String) As String
        ' My.Settings.Upgrade carries user settings over from an earlier application version. The
        ' flag is cleared afterwards so the upgrade runs only once. Failures from this point on,
        ' including a missing key, are caught by the callers.
        If My.Settings.UpgradeRequired Then
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
        End If
        Return My.Settings(key).ToString()
    End Function

    Private Shared _UserSettings As ApplicationModel.UserSettings
    Public Shared Property UserSettings() As ApplicationModel.UserSettings
        Get
            If _UserSettings Is Nothing Then
                Try
                    ' An empty stored value and any read or parse error both end in a default
                    ' UserSettings. The error is logged and not passed on to the caller.
                    Dim setting = GetSettings("UserSettings")
                    If setting <> "" Then
                        Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.UserSettings)
                        _UserSettings = xmlSerializer.GetObject(setting)
                    End If
                Catch ex As Exception
                    LogManager.LogException("Exception reading My.Settings.UserSettings.", ex)
                Finally
                    If _UserSettings Is Nothing Then
                        _UserSettings = New ApplicationModel.UserSettings
                        LogManager.LogInfo("New UserSettings created.")
                    End If
                End Try
            End If
            Return _UserSettings
        End Get
        Set(value As ApplicationModel.UserSettings)
            ' Assigning replaces the cached instance but does not persist it. SaveUserSettings
            ' must be called for that.
            _UserSettings = value
        End Set
    End Property

    Public Shared Sub SaveUserSettings()
        ' If UserSettings was never read or assigned, nothing has been loaded and nothing is
        ' written.
        If _UserSettings Is Nothing Then Exit Sub
        Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.UserSettings)
        My.Settings.UserSettings = xmlSerializer.GetXML(UserSettings)
        My.Settings.Save()
    End Sub


    Private Shared _UserRoles As List(Of GALNOTIA.ApplicationModel.Role)
    Public Shared ReadOnly Property UserRoles() As List(Of ApplicationModel.Role)
        Get
            If _UserRoles Is Nothing Then
                _UserRoles = New List(Of ApplicationModel.Role)
            End If
            Return _UserRoles
        End Get
    End Property

    Private Shared _UserDBDefinitions As ApplicationModel.AppDBDefinitions
    Public Shared ReadOnly Property UserDBDefinitions() As ApplicationModel.AppDBDefinitions
        Get
            If _UserDBDefinitions Is Nothing Then
                'Load from My.Settings.UserDBDefinitions
                Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.AppDBDefinitions)
                Try
                    ' Uses the same fallback as UserSettings: empty or unreadable data gives an
                    ' empty AppDBDefinitions, and the error is logged.
                    Dim setting = GetSettings("UserDBDefinitions")
                    If setting <> "" Then
                        _UserDBDefinitions = xmlSerializer.GetObject(setting)
                    End If
                Catch ex As Exception
                    LogManager.LogException("Exception reading UserDBDefinitions.", ex)
                Finally
                    If _UserDBDefinitions Is Nothing Then
                        _UserDBDefinitions = New ApplicationModel.AppDBDefinitions
                        LogManager.LogInfo("New UserDBDefinitions created.")
                    End If
                End Try
                ' The handler is attached once, when the definitions are first loaded. From then
                ' on, adding or removing user definitions updates CompleteDBDefinitions.
                AddHandler _UserDBDefinitions.Items.CollectionChanged, AddressOf OnUserDBDefinitionCollectionChanged
            End If
            Return _UserDBDefinitions
        End Get
    End Property

    Private Shared Sub OnUserDBDefinitionCollectionChanged(sender As Object,
                                                           e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' New items get the completeness handler and join the complete list if they are already
        ' complete. Removed items lose the handler and leave the list. The Contains checks prevent
        ' duplicates and removals that would have no effect.
        If e.NewItems IsNot Nothing Then
            For Each newItem As ApplicationModel.DBDefinition In e.NewItems
                If Not CompleteDBDefinitions.Contains(newItem) AndAlso newItem.IsComplete Then
                    CompleteDBDefinitions.Add(newItem)
                End If
                AddHandler newItem.IsCompleteChanged, AddressOf OnDBDefinitionIsCompleteChanged
            Next
        End If
        If e.OldItems IsNot Nothing Then
            For Each oldItem As ApplicationModel.DBDefinition In e.OldItems
                RemoveHandler oldItem.IsCompleteChanged, AddressOf OnDBDefinitionIsCompleteChanged
                If CompleteDBDefinitions.Contains(oldItem) Then
                    CompleteDBDefinitions.Remove(oldItem)
                End If
            Next
        End If
    End Sub

    Private Shared Sub OnDBDefinitionIsCompleteChanged(dbDefinition As ApplicationModel.DBDefinition)
        ' Keeps a definition's membership in CompleteDBDefinitions equal to its current IsComplete
        ' value. Repeated events with the same state change nothing.
        If dbDefinition.IsComplete Then
            If Not CompleteDBDefinitions.Contains(dbDefinition) Then
                CompleteDBDefinitions.Add(dbDefinition)
            End If
        Else
            If CompleteDBDefinitions.Contains(dbDefinition) Then
                CompleteDBDefinitions.Remove(dbDefinition)
            End If
        End If
    End Sub

    Public Shared Sub SaveUserDBDefinitions()
        Dim xmlSerializer As New Tools.XMLSerializer(Of ApplicationModel.AppDBDefinitions)
        ' Reading UserDBDefinitions here loads it if needed, so calling this first writes back
        ' either the stored definitions or an empty set.
        My.Settings.UserDBDefinitions = xmlSerializer.GetXML(UserDBDefinitions)
        My.Settings.Save()
    End Sub

    Private Shared _SymetricEncyptionProvider As Encryption.ISymetricEncyptionProvider
    Public Shared ReadOnly Property SymetricEncyptionProvider() As Encryption.ISymetricEncyptionProvider
        Get
            If _SymetricEncyptionProvider Is Nothing Then
                ' AESServiceProvider is created on first use and the same instance is returned
                ' after that.
                _SymetricEncyptionProvider = New Encryption.AESServiceProvider
            End If
            Return _SymetricEncyptionProvider
        End Get
    End Property

    Private Shared _TimerEvents As App.TimerEvents
    Public Shared ReadOnly Property TimerEvents() As App.TimerEvents
        Get
            If _TimerEvents Is Nothing Then
                _TimerEvents = New App.TimerEvents
            End If
            Return _TimerEvents
        End Get
    End Property

#End Region 'Properties

End Class
