' Hosts one application model at a time for editing in a tree. It registers five menu entries on
' the supplied component and exposes commands to create, import, open, delete, reorder, save,
' export and close models. Creating, importing, opening and closing all go through SetAppModel.
' SetAppModel swaps the AppModelView in Items, sets which menus are enabled, and subscribes to the
' model so that any property change marks it as changed. Save, Save Copy and Close read two flags:
' whether the model has changed and whether it came from the database. After a save, delete or
' prompted close, the cached list of model infos is cleared, so AppModelInfos reads it again on
' next access.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Dialogs
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Messaging
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class AppModelControlView
  Implements INotifyPropertyChanged
#Region "Constructors"
  ''' <summary>
  ''' Adds five separate MenuData groups, each headed by an "Application Model" title item followed
  ''' by one command item. Only the GUID item starts enabled, because the others need an open model.
  ''' The constructor also loads the model info list and listens to the shared binding view, so a
  ''' change of database definition reloads that list.
  ''' </summary>
  Public Sub New(component As GALNOTIA.ApplicationModel.IComponent)
    Dim menu As MenuData
    If component Is Nothing Then
      Throw New ArgumentNullException("component")
    End If
    menu = New MenuData
    menu.Add(New MenuItemData With {.Title = "Application Model"})
    menuSave = New MenuItemData With {.Title = "Save", .IsCommandItem = True, .IsEnabled = False}
    AddHandler menuSave.Command, AddressOf OnSaveCommand
    menu.Add(menuSave)
    component.MenuItems.Add(menu)
    menu = New MenuData
    menu.Add(New MenuItemData With {.Title = "Application Model"})
    menuSaveCopy = New MenuItemData With {.Title = "Save Copy", .IsCommandItem = True, .IsEnabled = False}
    AddHandler menuSaveCopy.Command, AddressOf OnSaveCopyCommand
    menu.Add(menuSaveCopy)
    component.MenuItems.Add(menu)
    menu = New MenuData
    menu.Add(New MenuItemData With {.Title = "Application Model"})
    menuSaveFile = New MenuItemData With {.Title = "Export to File...", .IsCommandItem = True, .IsEnabled = False}
    AddHandler menuSaveFile.Command, AddressOf OnExportFileCommand
    menu.Add(menuSaveFile)
    component.MenuItems.Add(menu)
    menu = New MenuData
    menu.Add(New MenuItemData With {.Title = "Application Model"})
    menuGUID = New MenuItemData With {.Title = "Copy new GUID to clipboard", .IsCommandItem = True, .IsEnabled = True, .AddSeparator = True}
    AddHandler menuGUID.Command, AddressOf OnGuidCommand
    menu.Add(menuGUID)
    component.MenuItems.Add(menu)
    menu = New MenuData
    menu.Add(New MenuItemData With {.Title = "Application Model"})
    menuClose = New MenuItemData With {.Title = "Close", .IsCommandItem = True, .IsEnabled = False, .AddSeparator = True}
    AddHandler menuClose.Command, AddressOf OnCloseCommand
    menu.Add(menuClose)
    component.MenuItems.Add(menu)
    ' Both move commands start disabled; SetMoveCommands enables them once a movable item is
    ' selected.
    _MoveUpCommand = New CommandView(AddressOf OnMoveUpCommand)
    _MoveUpCommand.Header = "Move Up"
    _MoveUpCommand.IsEnabled = False
    _MoveDownCommand = New CommandView(AddressOf OnMoveDownCommand)
    _MoveDownCommand.Header = "Move Down"
    _MoveDownCommand.IsEnabled = False
    _AppModelInfos = GALNOTIA.DataAdapter.AppModelDataAdapter.ReadAppModelInfos()
    AddHandler M4View.Common.SharedView.BindingView.PropertyChanged, AddressOf OnBindingViewPropertyChanged
  End Sub
#End Region
#Region "INotifyPropertyChanged Members"
  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub RaisePropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
#End Region
#Region "AppModelInfos"
  Private Sub OnBindingViewPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    ' Only a change of the selected database definition reloads the info list; every other
    ' property name is ignored.
    If e.PropertyName = "SelectedDBDefinition" Then
      _AppModelInfos = GALNOTIA.DataAdapter.AppModelDataAdapter.ReadAppModelInfos()
      RaisePropertyChanged("AppModelInfos")
    End If
  End Sub
#Region "AppModelView"
  Private _AppModelView As AppModelView
  Private _AppModelOpen As Boolean

  ''' <summary>
  ''' Keeps Items holding at most the current model view: the old view is removed before the new one
  ''' is added. Passing the view that is already set returns early and raises no notifications.
  ''' </summary>
  Private Sub SetAppModelView(value As AppModelView)
    If _AppModelView Is value Then
      Exit Sub
    End If
    Items.Remove(_AppModelView)
    _AppModelView = value
    If value Is Nothing Then
      _AppModelOpen = False
    Else
      _AppModelOpen = True
      Items.Add(_AppModelView)
    End If
    RaisePropertyChanged("AppModelView")
    RaisePropertyChanged("AppModelOpen")
  End Sub
  Public ReadOnly Property AppModelView As AppModelView
    Get
      Return _AppModelView
    End Get
  End Property
  Public ReadOnly Property AppModelOpen As Boolean
    Get
      Return _AppModelOpen
    End Get
  End Property
#End Region
#Region "AppModelIsChanged, AppModelFromDB"
  Private _AppModelIsChanged As Boolean
  Private _AppModelFromDB As Boolean

  Private Sub SetAppModelChanged(value As Boolean)
    _AppModelIsChanged = value
    ' Save is enabled when a model is open and it is either edited or was never stored in the
    ' database. For example, a freshly created, untouched model (changed False, fromDB False) can
    ' still be saved.
    menuSave.IsEnabled = (_AppModelView IsNot Nothing AndAlso
                         (_AppModelIsChanged OrElse Not _AppModelFromDB))
    RaisePropertyChanged("AppModelIsChanged")
  End Sub
  Public ReadOnly Property AppModelIsChanged As Boolean
    Get
      Return _AppModelIsChanged
    End Get
  End Property

  Private Sub SetAppModelFromDB(value As Boolean)
    _AppModelFromDB = value
    RaisePropertyChanged("AppModelFromDB")
  End Sub
  Public ReadOnly Property AppModelFromDB As Boolean
    Get
      Return _AppModelFromDB
    End Get
  End Property
#End Region
  Private Sub SetAppModel(appModel As AppModel)
    SetAppModel(appModel, fromDB:=False)
  End Sub

  ''' <summary>
  ''' Returns early when asked to set the instance already shown, or Nothing when nothing is open.
  ''' For Nothing, the view is cleared and every model-bound menu is disabled. Otherwise the model
  ''' is wrapped in a new view, and Save starts enabled only for models not read from the database.
  ''' The subscription cast requires the model to be a DataObject.
  ''' </summary>
  Private Sub SetAppModel(appModel As AppModel, fromDB As Boolean)
    If (_AppModelView Is Nothing AndAlso appModel Is Nothing) OrElse
       (_AppModelView IsNot Nothing AndAlso ReferenceEquals(appModel, _AppModelView.AppModel)) Then
      Exit Sub
    End If
    If appModel Is Nothing Then
      SetAppModelFromDB(False)
      SetAppModelView(Nothing)
      menuClose.IsEnabled = False
      menuSave.IsEnabled = False
      menuSaveCopy.IsEnabled = False
      menuSaveFile.IsEnabled = False
      ' Runs after the view is cleared, so the Save state it computes is False.
      SetAppModelChanged(False)
    Else
      SetAppModelFromDB(fromDB)
      SetAppModelView(New AppModelView(appModel))
      menuClose.IsEnabled = True
      menuSave.IsEnabled = Not fromDB
      menuSaveCopy.IsEnabled = True
      menuSaveFile.IsEnabled = True
      ' Any property change on the model marks it as changed, which enables Save through
      ' SetAppModelChanged.
      AddHandler CType(Me.AppModelView.AppModel, DataObject).PropertyChanged, AddressOf OnAppModelPropertyChanged
    End If
  End Sub
  Private Sub OnAppModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    SetAppModelChanged(True)
  End Sub
#End Region
#Region "Items, SelectedItemView"
  Private _Items As ObservableCollection(Of AppModelItemView)
  Public ReadOnly Property Items As ObservableCollection(Of AppModelItemView)
    Get
      If _Items Is Nothing Then
        _Items = New ObservableCollection(Of AppModelItemView)
      End If
      Return _Items
    End Get
  End Property

  Private _SelectedItemView As AppModelItemView
  Public Property SelectedItemView As AppModelItemView
    Get
      Return _SelectedItemView
    End Get
    Set(value As AppModelItemView)
      _SelectedItemView = value
      SetMoveCommands()
      RaisePropertyChanged("SelectedItemView")
    End Set
  End Property
#End Region
#Region "Move commands"
  ''' <summary>
  ''' Up is disabled at the first sibling position and Down at the last. Example: with three
  ''' siblings and the selection at index 2, Up is enabled and Down is disabled. A single child
  ''' (index 0, count 1) disables both.
  ''' </summary>
  Private Sub SetMoveCommands()
    Dim index As Integer
    If _SelectedItemView Is Nothing OrElse
     Not _SelectedItemView.CanMove OrElse
     _SelectedItemView.Node Is Nothing Then
      Me.MoveUpCommand.IsEnabled = False
      Me.MoveDownCommand.IsEnabled = False
      Exit Sub
    End If
    index = _SelectedItemView.Node.Items.IndexOf(_SelectedItemView)
    If index = 0 Then
      Me.MoveUpCommand.IsEnabled = False
    Else
      Me.MoveUpCommand.IsEnabled = True
    End If
    If index = _SelectedItemView.Node.Items.Count - 1 Then
      Me.MoveDownCommand.IsEnabled = False
    Else
      Me.MoveDownCommand.IsEnabled = True
    End If
  End Sub

  Private _MoveUpCommand As CommandView
  Public ReadOnly Property MoveUpCommand As CommandView
    Get
      Return _MoveUpCommand
    End Get
  End Property
  Private Sub OnMoveUpCommand(parameter As Object)
    Try
      MoveUp()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnMoveUpCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Recomputes the position instead of relying on the command state, so moving the first item is a
  ''' no-op. A Nothing selection throws here, and OnMoveUpCommand catches and shows the error.
  ''' </summary>
  Private Sub MoveUp()
    Dim index As Integer
    Dim newIndex As Integer
    If Me.SelectedItemView.Node Is Nothing OrElse Me.SelectedItemView.Node.Items.IndexOf(Me.SelectedItemView) = 0 Then
      Exit Sub
    End If
    index = Me.SelectedItemView.Node.Items.IndexOf(Me.SelectedItemView)
    newIndex = index - 1

    Me.Move(index, newIndex)
  End Sub

  Private _MoveDownCommand As CommandView
  Public ReadOnly Property MoveDownCommand As CommandView
    Get
      Return _MoveDownCommand
    End Get
  End Property
  Private Sub OnMoveDownCommand(parameter As Object)
    Try
      MoveDown()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnMoveDownCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Mirrors MoveUp: moving the last sibling (index equal to Count - 1) does nothing.
  ''' </summary>
  Private Sub MoveDown()
    Dim index As Integer
    Dim newIndex As Integer
    If Me.SelectedItemView.Node Is Nothing OrElse Me.SelectedItemView.Node.Items.IndexOf(Me.SelectedItemView) = Me.SelectedItemView.Node.Items.Count - 1 Then
      Exit Sub
    End If
    index = Me.SelectedItemView.Node.Items.IndexOf(Me.SelectedItemView)
    newIndex = index + 1

    Me.Move(index, newIndex)
  End Sub

  ''' <summary>
  ''' Moves the view within its parent's Items first, then updates the commands for the new
  ''' position. Finally it lets the item repeat the same index move in its underlying model through
  ''' OnMoved.
  ''' </summary>
  Private Sub Move(oldIndex As Integer, newIndex As Integer)
    SelectedItemView.Node.Items.Move(oldIndex, newIndex)
    'Set Move commands
    SetMoveCommands()
    Me.SelectedItemView.OnMoved(oldIndex, newIndex)
  End Sub
#End Region
#Region "New Command"
  Private _NewCommand As CommandView
  Public ReadOnly Property NewCommand As CommandView
    Get
      If _NewCommand Is Nothing Then
        _NewCommand = New CommandView(AddressOf OnNewCommand)
      End If
      Return _NewCommand
    End Get
  End Property
  Private Sub OnNewCommand(parameter As Object)
    Try
      NewAppModel()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnNewCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Collects the titles of stored models so that GetIndexedName can pick a "Model " name not
  ''' already in that list. The new model is passed with fromDB False, so Save is enabled at once.
  ''' </summary>
  Private Sub NewAppModel()
    Dim appModel As AppModel
    Dim list As List(Of String)
    appModel = New AppModel
    'Make sure the title is unique
    list = New List(Of String)
    For Each info As GALNOTIA.DataAdapter.AppModelInfo In Me.AppModelInfos
      list.Add(info.Title)
    Next
    appModel.Title = StringFunctions.GetIndexedName("Model ", list)
    SetAppModel(appModel)
  End Sub
#End Region

#Region "Open and Delete Commands"
  Public Sub OpenAppModel(info As GALNOTIA.DataAdapter.AppModelInfo)
    Try
      If info Is Nothing Then
        Throw New ArgumentNullException("info")
      End If
      Dim appModel As AppModel = GALNOTIA.DataAdapter.AppModelDataAdapter.ReadAppModel(info.ID)
      ' A model read from the database keeps Save disabled until it is edited.
      SetAppModel(appModel, True)
    Catch ex As Exception
      MessageView.Show("Exception opening application model:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub

  Public Sub DeleteAppModel(info As GALNOTIA.DataAdapter.AppModelInfo)
    Try
      If info Is Nothing Then
        Throw New ArgumentNullException("info")
      End If
      Dim result As MessageResult
      ' Nothing is deleted unless the user confirms with OK.
      result = MessageView.Show("Delete " & info.Title & "?", MessageButtons.OKCancel)
      If result = MessageResult.OK Then
        GALNOTIA.DataAdapter.AppModelDataAdapter.DeleteAppModel(info.ID)
        'So that the info-list can be read again
        _AppModelInfos = Nothing
        RaisePropertyChanged("AppModelInfos")
      End If
    Catch ex As Exception
      MessageView.Show("Exception deleting application model:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
#End Region
#Region "Import file"
  Private _ImportFileCommand As CommandView
  Public ReadOnly Property ImportFileCommand As CommandView
    Get
      If _ImportFileCommand Is Nothing Then
        _ImportFileCommand = New CommandView(AddressOf OnImportFileCommand)
      End If
      Return _ImportFileCommand
    End Get
  End Property
  Private _AppModelInfos As List(Of GALNOTIA.DataAdapter.AppModelInfo)
  Public ReadOnly Property AppModelInfos As List(Of GALNOTIA.DataAdapter.AppModelInfo)
    Get
      ' Lazily reloads after any code has cleared the cache by setting it to Nothing.
      If _AppModelInfos Is Nothing Then
        _AppModelInfos = GALNOTIA.DataAdapter.AppModelDataAdapter.ReadAppModelInfos()
      End If
      Return _AppModelInfos
    End Get
  End Property
  Private Sub OnImportFileCommand(parameter As Object)
    Try
      ImportFile()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnImportFileCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  Private Sub ImportFile()
    Dim fileName As String
    Dim appModel As AppModel
    fileName = FileDialogView.ShowOpenDialog(New FileDialogProperties With {.Title = "Open Application Model", .Filter = "XML documents (.xml)|*.xml"})
    ' An empty file name means the dialog was cancelled.
    If fileName = "" Then
      Exit Sub
    End If
    appModel = GALNOTIA.DataAdapter.AppModelDataAdapter.ReadAppModel(XMLReader.ReadXMLFromFile(fileName))
    ' An imported model is set with fromDB False, so it counts as unsaved until it is stored.
    SetAppModel(appModel)
  End Sub
#End Region
#Region "Save Command"
  Private menuSave As GALNOTIA.ApplicationModel.MenuItemData
  Private Sub OnSaveCommand(parameter As Object)
    Try
      Dim result As MessageResult
      ' Uses the open view directly; this menu item is only enabled while a model view exists.
      result = MessageView.Show("Save " & Me._AppModelView.Header & "?", MessageButtons.OKCancel)
      If result <> MessageResult.OK Then
        Exit Sub
      End If
      SaveAppModel()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnSaveCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
#End Region
#Region "Save Copy Command"
  Private menuSaveCopy As GALNOTIA.ApplicationModel.MenuItemData
  Private Sub OnSaveCopyCommand(parameter As Object)
    Try
      Dim result As MessageResult
      result = MessageView.Show("Save copy of " & Me._AppModelView.Header & "?", MessageButtons.OKCancel)
      If result <> MessageResult.OK Then
        Exit Sub
      End If
      ' The new GUID and title suffix are applied to the open model itself, so after saving, the
      ' editor continues on the copy. For example, "Model 1" becomes "Model 1 (Copy)".
      Me._AppModelView.AppModel.SetNewGuid()
      Me._AppModelView.AppModel.Title = Me._AppModelView.AppModel.Title & " (Copy)"
      SaveAppModel()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnSaveCopyCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
#End Region
#Region "Save model"
  ''' <summary>
  ''' The flags and the info cache are updated only when the adapter save returns without throwing.
  ''' On failure the flags stay as they were, which CloseAppModel checks after calling this.
  ''' </summary>
  Private Sub SaveAppModel()
    Try
      GALNOTIA.DataAdapter.AppModelDataAdapter.SaveAppModel(_AppModelView.AppModel)
      SetAppModelFromDB(True)
      SetAppModelChanged(False)
      _AppModelInfos = Nothing
      RaisePropertyChanged("AppModelInfos")
    Catch ex As Exception
      MessageView.Show("Exception saving application model: " & ex.Message, ex)
    End Try
  End Sub
#End Region

#Region "Menu export command"
  Private menuSaveFile As GALNOTIA.ApplicationModel.MenuItemData
  Private Sub OnExportFileCommand(parameter As Object)
    Try
      ExportFile()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnExportFileCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  Private Sub ExportFile()
    Dim properties As New FileDialogProperties
    Dim fileName As String
    Dim serializer As New XMLSerializer(Of AppModel)
    properties.Title = "Save Application Model"
    properties.DefaultExt = ".xml"
    properties.Filter = "XML documents (.xml)|*.xml"
    fileName = FileDialogView.ShowSaveDialog(properties)
    ' An empty name means the save dialog was cancelled, so nothing is written.
    If fileName = "" Then
      Exit Sub
    End If
    ' Exporting leaves the changed and fromDB flags untouched, so a model written only to a file
    ' still counts as unsaved.
    serializer.WriteObjectToFile(fileName, _AppModelView.AppModel, _AppModelView.AppModel.LibraryInfo)
  End Sub
#End Region
#Region "Guid command"
  Private menuGUID As GALNOTIA.ApplicationModel.MenuItemData
  Private Sub OnGuidCommand(parameter As Object)
    Try
      ' Each call puts a fresh GUID string on the clipboard; it does not depend on any open model.
      ClipboardView.SetText(System.Guid.NewGuid.ToString)
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnGuidCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
#End Region
#Region "Close command"
  Private menuClose As GALNOTIA.ApplicationModel.MenuItemData

  Private Sub OnCloseCommand(parameter As Object)
    Try
      CloseAppModel()
    Catch ex As Exception
      MessageView.Show("Exception in AppModelControlView.OnCloseCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
  Private Sub CloseAppModel()
    CloseAppModel(True)
  End Sub
  Public Function CloseAppModelOnAppClosing() As Boolean
    ' Returns whether application shutdown may continue; False lets the caller stop closing.
    Return CloseAppModel(False)
  End Function
  ''' <summary>
  ''' Returns False when the user cancels the save prompt or the save fails. With no model open, an
  ''' error is shown and True is still returned, so closing is never blocked. If the model is
  ''' unchanged and showNoChangesDialog is False, the model stays set and True is returned.
  ''' </summary>
  Private Function CloseAppModel(showNoChangesDialog As Boolean) As Boolean
    Dim result As MessageResult
    Dim data As MessageData
    If _AppModelView Is Nothing OrElse _AppModelView.AppModel Is Nothing Then
      MessageView.Show("No application model found.", MessageSeverity.Exception)
      LogManager.LogException("Exception in AppModelControlView.OnCloseCommand: Me._AppModelView or Me._AppModelView.AppModel is null.")
      Return True
    End If
    ' Uses the same condition as Save enabling, so a new or imported model prompts here even if it
    ' was never edited.
    If _AppModelIsChanged OrElse Not _AppModelFromDB Then
      data = New MessageData
      data.Message = _AppModelView.Header & " has changed." & vbCrLf
      data.Message = data.Message & "Do you want to save the changes before closing?"
      data.Buttons = MessageButtons.YesNoCancel
      ' If the dialog returns its default, the model is closed without saving.
      data.DefaultResult = MessageResult.No
      result = MessageView.Show(data)
      Select Case result
        Case MessageResult.Yes
          ' SaveAppModel shows its own errors. A model that is still unsaved after it stays open,
          ' so its changes are not lost.
          SaveAppModel()
          If _AppModelIsChanged OrElse Not _AppModelFromDB Then Return False
          SetAppModel(Nothing)
        Case MessageResult.No
          SetAppModel(Nothing)
        Case MessageResult.Cancel
          Return False
      End Select
      'So that the info-list can be read again
      _AppModelInfos = Nothing
      RaisePropertyChanged("AppModelInfos")
    Else
      If showNoChangesDialog Then
        result = MessageView.Show("Close " & Me._AppModelView.Header & "?", MessageButtons.OKCancel)
        If result = MessageResult.OK Then
          SetAppModel(Nothing)
        End If
      End If
    End If
    Return True
  End Function
#End Region

End Class
