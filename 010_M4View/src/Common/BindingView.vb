' Exposes application-wide state from GALNOTIA.M4App to data-bound views as read-only properties,
' and keeps the one selected database definition. The constructor subscribes to the shared
' definitions collection and to the definition-changed event. SetSelectedDBDefinition writes the
' selection back into M4App and then calls RaiseChanges, so bindings re-read every dependent
' property. Most getters compute their value from M4App or the licensing info on each read and
' cache nothing, so a change notification is all a binding needs to refresh. When the selected
' definition is removed from the collection, the selection is cleared before notifications go out.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Types

Namespace Common
  Public Class BindingView
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Listeners re-read the named property from this instance, so the name must match a public
    ''' property exactly or the bound value stays stale.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' No handler is removed anywhere in this class, so each instance keeps receiving these events
    ''' for as long as the M4App event sources live.
    ''' </summary>
    Public Sub New()
      AddHandler GALNOTIA.M4App.CompleteDBDefinitions.CollectionChanged, AddressOf OnCompleteDBDefinitionsCollectionChanged
      AddHandler GALNOTIA.M4App.DBDefinitionChanged, AddressOf OnDBDefinitionChanged
    End Sub

    ''' <summary>
    ''' Nothing means no definition is selected; it is written only through SetSelectedDBDefinition,
    ''' which also keeps M4App.DBDefinition equal to it.
    ''' </summary>
    Private _SelectedDBDefinition As DBDefinition

    ''' <summary>
    ''' Only CanSelectDB and CanSelectOtherDB are raised here. Every other dependent property is
    ''' refreshed through RaiseChanges.
    ''' </summary>
    Private Sub OnDBDefinitionChanged()
      RaisePropertyChanged("CanSelectDB")
      RaisePropertyChanged("CanSelectOtherDB")
    End Sub

    ''' <summary>
    ''' Every property whose value depends on the selection, the client model or the licensing info
    ''' is listed here. A new dependent property must be added to this list, or its bound value will
    ''' not refresh after a selection change.
    ''' </summary>
    Private Sub RaiseChanges()
      RaisePropertyChanged("SelectedDBDefinition")
      RaisePropertyChanged("ClientAppModel")
      RaisePropertyChanged("AppInfo")
      RaisePropertyChanged("AppInfoList")
      RaisePropertyChanged("IsWindowMenuVisible")
      RaisePropertyChanged("CanShowClientControl")
      RaisePropertyChanged("CanShowAppDBObjects")
      RaisePropertyChanged("CanShowAppModel")
      RaisePropertyChanged("CanShowLicenses")
      RaisePropertyChanged("IsLicensed")
      RaisePropertyChanged("LicenseHeader")
      RaisePropertyChanged("LicenseMessage")
      RaisePropertyChanged("Licenses")
      RaisePropertyChanged("HasLicenses")
      RaisePropertyChanged("CanSelectOtherDB")
      RaisePropertyChanged("CanSelectDB")
    End Sub

    ''' <summary>
    ''' Forwarded live from M4App with no local copy, so it reflects whatever model M4App holds when
    ''' the binding reads it.
    ''' </summary>
    Public ReadOnly Property ClientAppModel As AppModel
      Get
        Return GALNOTIA.M4App.ClientAppModel
      End Get
    End Property

    Public ReadOnly Property AppProperties As AppProperties
      Get
        Return GALNOTIA.M4App.AppProperties
      End Get
    End Property

    ''' <summary>
    ''' Read-only so that every change goes through SetSelectedDBDefinition and cannot bypass the
    ''' M4App update or the notifications.
    ''' </summary>
    Public ReadOnly Property SelectedDBDefinition As DBDefinition
      Get
        Return _SelectedDBDefinition
      End Get
    End Property

    ''' <summary>
    ''' M4App.DBDefinition is assigned before RaiseChanges because CanSelectDB and CanSelectOtherDB
    ''' read M4App.DBDefinition rather than the local field; raising first would let bindings read
    ''' the old value. Passing Nothing clears the selection.
    ''' </summary>
    Public Sub SetSelectedDBDefinition(ByVal definition As DBDefinition)
      _SelectedDBDefinition = definition
      GALNOTIA.M4App.DBDefinition = _SelectedDBDefinition
      RaiseChanges()
    End Sub

    ''' <summary>
    ''' The Is comparison matches by reference, and the loop stops at the first match. A Reset
    ''' notification carries no OldItems, so it leaves the selection untouched. RaiseChanges still
    ''' runs afterwards, so count-based properties such as IsWindowMenuVisible refresh even when the
    ''' selection did not change.
    ''' </summary>
    Private Sub OnCompleteDBDefinitionsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
      If e.OldItems IsNot Nothing Then
        For Each removedDBDefinition As DBDefinition In e.OldItems
          If removedDBDefinition Is SelectedDBDefinition Then
            SetSelectedDBDefinition(Nothing)
            Exit For
          End If
        Next
      End If
      RaiseChanges()
    End Sub

    ''' <summary>
    ''' IsMenuVisible is not in RaiseChanges, so callers must invoke this after changing
    ''' UserSettings.UsageAccepted for the menu binding to update.
    ''' </summary>
    Public Sub ApplyUsageAccepted()
      RaisePropertyChanged("IsMenuVisible")
    End Sub

    Public ReadOnly Property IsMenuVisible As Boolean
      Get
        Return (GALNOTIA.M4App.UserSettings.UsageAccepted)
      End Get
    End Property

    Public ReadOnly Property IsWindowMenuVisible As Boolean
      Get
        ' With CanAddDBDefinitions off, a count of 1 gives False and a count of 2 gives True.
        If GALNOTIA.M4App.AppSettings.CanAddDBDefinitions OrElse GALNOTIA.M4App.CompleteDBDefinitions.Count > 1 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Creator may always switch. Other app types may choose only while no definition is
    ''' set, so the choice locks once made.
    ''' </summary>
    Public ReadOnly Property CanSelectDB As Boolean
      Get
        If GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.Creator OrElse GALNOTIA.M4App.DBDefinition Is Nothing Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property

    Public ReadOnly Property CanSelectOtherDB As Boolean
      Get
        ' Unlike CanSelectDB, this needs at least two definitions, so with a single definition it
        ' is False even for Creator.
        If GALNOTIA.M4App.CompleteDBDefinitions.Count > 1 Then
          If GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.Creator OrElse GALNOTIA.M4App.DBDefinition Is Nothing Then
            Return (True)
          End If
        End If
        Return (False)
      End Get
    End Property

    ''' <summary>
    ''' Shared properties read the settings directly and never raise PropertyChanged, so bindings to
    ''' them do not update if the settings change later.
    ''' </summary>
    Public Shared ReadOnly Property CanSelectLanguage As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.BackOffice)
      End Get
    End Property

    Public Shared ReadOnly Property CanEditUserName As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.CanEditUserName)
      End Get
    End Property

    Public Shared ReadOnly Property CanEditDomainName As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.CanEditDomainName)
      End Get
    End Property

    Public Shared ReadOnly Property CanShowOptions As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.CanShowOptions)
      End Get
    End Property

    Public ReadOnly Property CanShowClientControl As Boolean
      Get
        ' Reads the local field, so it follows SetSelectedDBDefinition directly.
        Return (GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.BackOffice AndAlso
                _SelectedDBDefinition IsNot Nothing)
      End Get
    End Property

    Public ReadOnly Property CanShowUserDBDefinitions As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.CanAddDBDefinitions)
      End Get
    End Property

    ''' <summary>
    ''' The three Creator pages share this exact condition. Keep them aligned with the one
    ''' raised in RaiseChanges.
    ''' </summary>
    Public ReadOnly Property CanShowAppDBObjects As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.Creator AndAlso
          SelectedDBDefinition IsNot Nothing)
      End Get
    End Property

    Public ReadOnly Property CanShowAppModel As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.Creator AndAlso
          SelectedDBDefinition IsNot Nothing)
      End Get
    End Property

    Public ReadOnly Property CanShowLicenses As Boolean
      Get
        Return (GALNOTIA.M4App.AppSettings.M4AppType = GALNOTIA.ApplicationModel.M4AppType.Creator AndAlso
          SelectedDBDefinition IsNot Nothing)
      End Get
    End Property

    Public ReadOnly Property AppInfoList As List(Of DescriptionValueType)
      Get
        ' A new list is built on every read. Without a client model it holds 4 rows: adapter,
        ' model-none, session ID and exception key. With a model it holds 7: adapter, model
        ' header, version, client control, group reader, session ID and exception key.
        Dim result As New List(Of DescriptionValueType)
        Dim infoText = GALNOTIA.Tools.Resources.GetString("NounDatabaseAdapter")
        Dim infoModel = GALNOTIA.Tools.Resources.GetString("NounApplicationModel")
        Dim infoVersion = GALNOTIA.Tools.Resources.GetString("NounApplicationModelVersion")
        Dim infoControl = GALNOTIA.Tools.Resources.GetString("NounClientControl")
        Dim infoGroupReader = GALNOTIA.Tools.Resources.GetString("NounGroupReader")
        Dim infoSessionID = GALNOTIA.Tools.Resources.GetString("NounSessionID")
        Dim infoExceptionKey = GALNOTIA.Tools.Resources.GetString("NounExceptionKey")
        Dim noneText = GALNOTIA.Tools.Resources.GetString("NounDatabaseAdapterNone")
        Dim noneModel = GALNOTIA.Tools.Resources.GetString("NounApplicationModelNone")
        Dim noneControl = GALNOTIA.Tools.Resources.GetString("NounClientControlNone")
        Dim noneGroupReader = GALNOTIA.Tools.Resources.GetString("NounGroupReaderNone")
        If GALNOTIA.M4App.DBAdapter Is Nothing Then
          result.Add(New DescriptionValueType With {.Description = infoText, .Value = noneText})
        Else
          result.Add(New DescriptionValueType With {.Description = infoText, .Value = GALNOTIA.M4App.DBAdapter.ToString})
        End If
        If GALNOTIA.M4App.ClientAppModel Is Nothing Then
          result.Add(New DescriptionValueType With {.Description = infoModel, .Value = noneModel})
        Else
          result.Add(New DescriptionValueType With {.Description = infoModel, .Value = ClientAppModel.Header})
          result.Add(New DescriptionValueType With {.Description = infoVersion, .Value = GALNOTIA.M4App.ClientAppModel.Version.VersionString})
          ' OrElse short-circuits, so ClassName is reached only when ComponentModel and
          ' ClientControl both exist and the control is not empty.
          If GALNOTIA.M4App.ClientAppModel.ComponentModel Is Nothing OrElse GALNOTIA.M4App.ClientAppModel.ComponentModel.ClientControl Is Nothing OrElse GALNOTIA.M4App.ClientAppModel.ComponentModel.ClientControl.IsEmpty Then
            result.Add(New DescriptionValueType With {.Description = infoControl, .Value = noneControl})
          Else
            result.Add(New DescriptionValueType With {.Description = infoControl, .Value = GALNOTIA.M4App.ClientAppModel.ComponentModel.ClientControl.DefinedClass.ClassName})
          End If
          If GALNOTIA.M4App.ClientAppModel.GroupReaderObject Is Nothing Then
            result.Add(New DescriptionValueType With {.Description = infoGroupReader, .Value = noneGroupReader})
          Else
            result.Add(New DescriptionValueType With {.Description = infoGroupReader, .Value = GALNOTIA.M4App.ClientAppModel.GroupReaderObject.ToString})
          End If
        End If
        result.Add(New DescriptionValueType With {.Description = infoSessionID, .Value = GALNOTIA.M4App.Session.SessionID.ToString})
        ' A failure here is caught so that the list is still returned; the row then carries the
        ' exception message instead of the hash.
        Try
          result.Add(New DescriptionValueType With {.Description = infoExceptionKey, .Value = GALNOTIA.Tools.Network.GetExceptionHash()})
        Catch ex As Exception
          result.Add(New DescriptionValueType With {.Description = infoExceptionKey, .Value = "Exception retrieving network address: " + ex.Message})
        End Try
        Return (result)
      End Get
    End Property

    Public ReadOnly Property AppInfo As String
      Get
        Dim infos As New List(Of String)
        For Each info In AppInfoList
          ' One line per AppInfoList row, joined with CRLF, so the 7-row case gives 7 lines and 6
          ' line breaks.
          infos.Add(info.Description & ": " & info.ValueString)
        Next
        Return (String.Join(vbCrLf, infos))
      End Get
    End Property

    Public ReadOnly Property Licenses As List(Of GALNOTIA.App.LicenseInfo)
      Get
        Return (GALNOTIA.App.LicensingInfo.EffectiveLicenses)
      End Get
    End Property

    Public ReadOnly Property HasLicenses As Boolean
      Get
        ' AndAlso checks for Nothing before Count is read, so a missing list yields False instead
        ' of throwing.
        If GALNOTIA.App.LicensingInfo.EffectiveLicenses IsNot Nothing AndAlso GALNOTIA.App.LicensingInfo.EffectiveLicenses.Count > 0 Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property

    Public ReadOnly Property IsLicensed As Boolean
      Get
        Return (GALNOTIA.App.LicensingInfo.Info.IsLicensed)
      End Get
    End Property

    Public ReadOnly Property LicenseHeader As String
      Get
        ' NoDBConnection is checked first, so it takes precedence over IsLicensed.
        If GALNOTIA.App.LicensingInfo.Info.NoDBConnection Then
          Return (GALNOTIA.Tools.Resources.GetString("NounNoLicensingInfo"))
        ElseIf GALNOTIA.App.LicensingInfo.Info.IsLicensed Then
          Return (GALNOTIA.Tools.Resources.GetString("NounLicensed"))
        Else
          Return (GALNOTIA.Tools.Resources.GetString("NounUnlicensed"))
        End If
      End Get
    End Property

    Public ReadOnly Property LicenseMessage As String
      Get
        Return (GALNOTIA.App.LicensingInfo.Info.LicensingMessage)
      End Get
    End Property

  End Class
End Namespace
