' Hosts a navigation tree component that searches for records, opens them as editable views, and
' offers save, close and delete on them. OnLoading builds the search view, its control and the
' component's commands. A single search hit goes straight to ReadEmploy, while several hits get a
' result view. Add, read, save, close and close-children are published as delegates on the shared
' ComponentCommons object, so views and controls built here call back into this component through
' it. Each opened view subtree runs through the recursive OnAddEmploy, which attaches controls and
' per-row commands once, and command and event entry points turn errors into messages.
Imports GALNOTIA
Imports M4View.Common
Imports M4View.Client
Imports M4View.Messaging
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements
Imports M4ComponentsWpf.EmployElements

Namespace EmployComponents

    ''' <summary>
    ''' Serialized as a data contract, so only members marked DataMember, here ComponentCommons,
    ''' survive a round trip. The delegates, the control and the search view are rebuilt by
    ''' OnDeserialized and OnLoading.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Class TreeEmployComponent
        Inherits EmployComponent


#Region "Clone: Supports the Clone command"

        ''' <summary>
        ''' Creates a clone from the EmployComponent.
        ''' </summary>
        Public Overrides Function TemplateCopy() As GALNOTIA.ApplicationModel.ITemplate
            ' MemberwiseClone is shallow, so the clone first shares this instance's
            ' ComponentCommons, control and search view references.
            Dim clonedObject As TreeEmployComponent = DirectCast(MemberwiseClone(), TreeEmployComponent)
            ' Gives the clone its own ComponentCommons. Assigning through the property also moves
            ' the WithEvents subscription to the new instance, so property changes of the copy
            ' raise events on the clone.
            clonedObject.ComponentCommons = ComponentCommons.Clone()
            ' Rewires the delegates on the cloned ComponentCommons. AddressOf binds to the object
            ' it is called on, so without this the copied commons would still call back into the
            ' original component.
            clonedObject.OnLoaded()
            Return clonedObject
        End Function

#End Region


#Region "Initialisierung und Aufbau des Views"

        ''' <summary>
        ''' Holds the SearchControl returned by Control. It stays Nothing until OnLoading runs, and
        ''' is typed Object because Control is declared that way.
        ''' </summary>
        Private _ComponentControl As Object

        Public Sub New()
            ' Runs at construction so a new component's ComponentCommons exists and carries its
            ' delegates before any view uses it.
            OnLoaded()
        End Sub

        ''' <summary>
        ''' Wird beim rekonstruieren aufgefufen (in Designer bei Aufziehen der Component auf dem LayoutView
        ''' oder beim Deserialisieren der Component und wenn die Component geclont worden ist. 
        ''' Dann wird es vom MemberwiseClone herkommend direkt rekonstruiert. Der Designer gibt der Component in diesem Fall
        ''' jedoch keinen Context mit. Alle afeter OnDeserialized sind nicht relevant
        ''' </summary>
        <Runtime.Serialization.OnDeserialized>
        Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            ' Data contract deserialization does not run the constructor, so this is the only
            ' place a deserialized component gets its delegates wired.
            OnLoaded()
        End Sub

        Private Sub OnLoaded()
            ' ComponentCommons.AddEmploy is invoked with two arguments in AddEmploy and
            ' ReadEmploy, so this binds to the two-parameter AddEmploy overload that expands and
            ' selects the new view.
            ComponentCommons.AddEmploy = AddressOf AddEmploy
            ComponentCommons.CloseEmploy = AddressOf CloseEmploy
            ComponentCommons.CloseChildren = AddressOf CloseChildren
            ComponentCommons.SaveEmploy = AddressOf SaveEmploy
            ComponentCommons.ReadEmploy = AddressOf ReadEmploy
        End Sub

        ''' <summary>
        ''' Must run before any search, command or delete handler fires, because they all use
        ''' ComponentView set here.
        ''' </summary>
        Public Overrides Sub OnLoading(view As M4View.Client.ComponentView)
            Me.ComponentView = view
            ' Assigning to the WithEvents field attaches OnWillSearch, OnSearched and the
            ' two-parameter AddEmploy to this search view's events.
            currentSearchView = New SearchView(AccessModelNode, ComponentCommons) With {.ComponentView = view}
            _ComponentControl = New SearchControl(currentSearchView)
            ' Called last because the commands are added to ComponentView's context menu and need
            ' the view set above.
            AddCommands()
        End Sub


        ''' <summary>
        ''' WithEvents, so replacing the instance through the property detaches the handler from the
        ''' old object and attaches it to the new one.
        ''' </summary>
        Private WithEvents _ComponentCommons As ComponentCommons

        <Runtime.Serialization.DataMember(),
            ComponentModel.Browsable(True),
            ComponentModel.Category("TreeEmployComponent"),
            Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()>
        Public Property ComponentCommons() As ComponentCommons
            Get
                ' Created lazily, so the getter never returns Nothing, even for a component
                ' deserialized without this member.
                If _ComponentCommons Is Nothing Then
                    _ComponentCommons = New ComponentCommons
                End If
                Return _ComponentCommons
            End Get
            Set(ByVal value As ComponentCommons)
                _ComponentCommons = value
                ' Only raises the change. The delegates set in OnLoaded are not copied onto an
                ' instance assigned here.
                RaisePropertyChanged("ComponentCommons")
            End Set
        End Property

        Private Sub OnComponentCommonsPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _ComponentCommons.PropertyChanged
            ' Forwards nested changes with a prefixed path. A change of DeleteDialogType on the
            ' commons is raised here as "ComponentCommons.DeleteDialogType".
            RaisePropertyChanged(sender, "ComponentCommons." & e.PropertyName)
        End Sub

        ''' <summary>
        ''' Nothing until OnLoading; its events drive the search-to-open flow.
        ''' </summary>
        Private WithEvents currentSearchView As SearchView

        <Runtime.Serialization.IgnoreDataMember(),
            ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property Control() As Object
            Get
                Return _ComponentControl
            End Get
        End Property

        ''' <summary>
        ''' Cancel is ByRef, so the search view reads the value set here after the handler returns
        ''' and decides whether to open the list.
        ''' </summary>
        Private Sub OnWillSearch(ByRef cancel As Boolean) Handles currentSearchView.WillOpenEmployList
            ' Nothing happens when several searches are allowed or no view of this component type
            ' is open yet. Disallow cancels the opening. CloseExisting closes the old views and leaves
            ' cancel False, so the search list still opens.
            If AccessModelNode.MultipleSearchRule <> GALNOTIA.ApplicationModel.MultipleSearchRule.Allow AndAlso ComponentView.ContainsView(ComponentView.ComponentTypeID) Then
                Select Case AccessModelNode.MultipleSearchRule
                    Case GALNOTIA.ApplicationModel.MultipleSearchRule.Disallow
                        cancel = True
                        MessageView.Show(Tools.Resources.GetString("ExprObjectIsAlreadyOpen", "[Object]", AccessModelNode.Header) & vbCrLf & vbCrLf & Tools.Resources.GetString("ExprCloseFirstExistingDialogs"), MessageSeverity.Info)
                    Case GALNOTIA.ApplicationModel.MultipleSearchRule.CloseExisting
                        ' Closes the component's existing child views of this type before the new
                        ' search list opens.
                        CloseChildItems(ComponentView.ComponentTypeID)
                End Select
            End If
        End Sub

        Private Sub OnSearched(ByVal search As GALNOTIA.EmployModel.Search) Handles currentSearchView.EmployListOpened
            ' Errors from Searched, including those ReadEmploy rethrows with the node header
            ' added, end here as a message instead of escaping the event.
            Try
                Searched(search)
            Catch ex As Exception
                MessageView.Show("Exception in TreeEmployComponent.OnSearched." & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        Private Sub Searched(ByVal search As GALNOTIA.EmployModel.Search)
            Select Case search.Result.Rows.Count
                ' No rows means nothing is opened and no message is shown from here.
                Case 0
                Case 1
                    ' A single hit is opened directly as a child of the component view, skipping
                    ' the result list.
                    ReadEmploy(search.Result.Rows(0), search, ComponentView)
                Case Else
                    ' For several hits a result view is built under the component view. It gets
                    ' ComponentCommons, so its control can reach the ReadEmploy delegate wired in
                    ' OnLoaded.
                    Dim resultView As New SearchResultView(ComponentView, currentSearchView, search, ComponentCommons)
                    resultView.Component = New ResultControl(resultView, ComponentCommons)
                    ' Expanding the parent and selecting the result view brings the list into view
                    ' in the tree.
                    ComponentView.IsExpanded = True
                    resultView.IsSelected = True
            End Select
        End Sub

        ''' <summary>
        ''' Erzeugt alle für die Component spezifischen Commands.
        ''' </summary>
        Private Sub AddCommands()
            ' The new-record command is bound to the Object overload of OnAddEmploy, which wraps
            ' AddEmploy in error handling.
            EmployView.AddNewRecordCommand(AccessModelNode, ComponentView, AddressOf OnAddEmploy)

            ' Save all walks every descendant of the component view, not just its direct children.
            Dim command As New CommandView(AddressOf OnSaveAllEmploys)
            command.Header = Tools.Resources.GetString("VerbSaveAll")
            command.Icon = "SaveAllIcon"
            ComponentView.ContextMenuItems.Add(command)

            ' Close all closes only views without children; see CloseChildren.
            command = New CommandView(AddressOf OnCloseAll)
            command.Header = Tools.Resources.GetString("VerbCloseAll")
            command.Icon = "CloseAllIcon"
            ComponentView.ContextMenuItems.Add(command)
        End Sub

        ''' <summary>
        ''' Adds the given or a found key to the UsedKeysList and reads the employ
        ''' </summary>
        Private Sub OnAddEmploy(ByVal parameter As Object)
            ' Exceptions are reported with the access node's header when one is set, so a missing
            ' node does not cause a second error while building the message.
            Try
                AddEmploy()
            Catch ex As Exception
                Dim message As String
                If AccessModelNode Is Nothing Then
                    message = "Exception in TreeEmployComponent.AddEmploy. AccessModelNode: [Nothing]." & vbCrLf & ex.Message
                Else
                    message = "Exception in TreeEmployComponent.AddEmploy. AccessModelNode: " & AccessModelNode.Header & "." & vbCrLf & ex.Message
                End If
                MessageView.Show(message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Adds the given or a found key to the UsedKeysList and reads the employ
        ''' </summary>
        Private Sub AddEmploy()
            ' Builds a new, unsaved row for this component's access node. The EmployView gets
            ' Nothing as its search because it was not opened from a result.
            Dim row As New GALNOTIA.EmployModel.EmployRow(AccessModelNode)
            Dim view As New EmployView(ComponentView, row, Nothing, ComponentCommons)
            ' Goes through the published delegate, which is the two-parameter AddEmploy unless
            ' replaced on the commons, so new records get the same control setup, expansion and
            ' selection as read ones.
            ComponentCommons.AddEmploy.Invoke(ComponentView, view)
        End Sub

        ''' <summary>
        ''' Adds the given or a found key to the UsedKeysList and reads the employ
        ''' </summary>
        Private Sub ReadEmploy(ByVal resultRow As DataRow, ByVal search As GALNOTIA.EmployModel.Search, ByVal parentView As M4View.Client.ComponentView)
            Dim key As Guid
            Try
                ' The result row must contain an M4ID column; its value is turned into a Guid by
                ' the search node's database adapter.
                key = search.AccessModelNode.DataNode.DBAdapter.ConvertToGuid(resultRow("M4ID"))
                ' The record is read with this component's access node, while the key and error
                ' texts use the search's node.
                Dim row As GALNOTIA.EmployModel.EmployRow = GALNOTIA.DataAdapter.EmployReader.ReadEmploy(AccessModelNode, key)
                ' A record with no readable child field is not opened; the user gets an info
                ' message and no view is added.
                If Not row.CanReadAnyChildField Then
                    MessageView.Show(Tools.Resources.GetString("ExprNoReadPermissionsForRecord"), MessageSeverity.Info)
                    Exit Sub
                End If

                ' The view is placed under the given parent, which is the component view when a
                ' search had a single hit.
                Dim view As New EmployView(parentView, row, search, ComponentCommons)
                ComponentCommons.AddEmploy.Invoke(parentView, view)

            Catch ex As GALNOTIA.DataAdapter.RecordNotFoundException
                ' Builds the not-found text from every non-empty column except M4ID. For a row
                ' with M4ID, Number "A-100", Group "" and Region "North", the message names the
                ' record as its singular header followed by "A-100, North" in quotes.
                Dim failReasons As New List(Of String)
                Dim caption = Tools.Resources.GetString("NounRecordNotFound")
                For Each column As DataColumn In resultRow.Table.Columns
                    If column.ColumnName = "M4ID" Then
                        Continue For
                    End If
                    Dim failReason = resultRow(column.ColumnName).ToString
                    If failReason = "" Then
                        Continue For
                    End If
                    failReasons.Add(failReason)
                Next
                Dim message = Tools.Resources.GetString("ExprObjectsNotFound", "[Objects]", search.AccessModelNode.SingularHeader & " """ & String.Join(", ", failReasons) & """")
                MessageView.Show(caption, message, MessageSeverity.Warning)

            Catch ex As GALNOTIA.DataAdapter.RecordLockedException
                ' A locked record is reported with the lock exception's own text appended, and no
                ' view is opened.
                Dim caption = Tools.Resources.GetString("NounRecordIsLocked")
                Dim message = Tools.Resources.GetString("ExprRecordCanNotBeOpened")
                message += vbCrLf & vbCrLf & ex.Message
                MessageView.Show(caption, message, MessageSeverity.Warning)

            Catch ex As Exception
                Dim message As String
                If AccessModelNode Is Nothing Then
                    message = "Exception in ReadEmploy. AccessModelNode: [Nothing]." & vbCrLf & ex.Message
                Else
                    message = "Exception in ReadEmploy. AccessModelNode: " & AccessModelNode.Header & "." & vbCrLf & ex.Message
                End If
                ' Other errors are wrapped with the node header and rethrown to the caller. When
                ' reached from OnSearched they end there as a message.
                Throw New Exception(message, ex)

            End Try
        End Sub

        ''' <summary>
        ''' Runs for the search view's AddEmploy event and, through the commons delegate, for every
        ''' record added or read by this component.
        ''' </summary>
        Private Sub AddEmploy(ByVal parentView As M4View.Client.ComponentView, ByVal addedView As M4View.Client.ComponentView) Handles currentSearchView.AddEmploy
            ' Resolves to the ComponentView overload, since addedView is typed ComponentView, so
            ' the whole new subtree gets its controls and commands.
            OnAddEmploy(addedView)
            parentView.IsExpanded = True
            ' When the view was added under another parent, that parent is expanded too, so the
            ' selected view is visible in the tree.
            If parentView IsNot addedView.Parent Then
                addedView.Parent.IsExpanded = True
            End If
            addedView.IsSelected = True
        End Sub

        ''' <summary>
        ''' Weist einem EmployRowTypeView seine Controls und EmployViews zu.
        ''' Wir ausgelöst bei Add im EmployControl und nach asynchronem Laden der Daten.
        ''' </summary>
        Private Sub OnAddEmploy(ByVal addedView As M4View.Client.ComponentView)
            ' Only row views get controls and commands. Other views are just expanded and walked
            ' for row views beneath them.
            If TypeOf addedView Is EmployRowView Then
                Dim rowView As EmployRowView = DirectCast(addedView, EmployRowView)

                ' Rows whose access node is excluded from the navigation tree get no control. A
                ' row that already has one keeps it, so calling this again for the same subtree
                ' does not replace a loaded control.
                If Not rowView.EmployRow.AccessNode.ExcludeFromNavigationTree AndAlso rowView.Component Is Nothing Then

                    'Den EmployControl vom Type EmployRowType zufügen und mit den Daten verbinden
                    'view ist bereits mit der richtigen employRowTypeID instanziert
                    Dim employRowControl As IEmployRowComponent = GetEmployControl(rowView.EmployRow.AccessNode.AccessKey)
                    ' The control and the view reference each other before OnLoading, so the
                    ' control can use the row view while loading.
                    rowView.Component = employRowControl
                    employRowControl.View = rowView
                    employRowControl.OnLoading(rowView)
                End If

                'Commands falls noch nicht erfolgt erzeugen
                If Not rowView.NewChildCommandsAdded Then
                    rowView.AddNewChildCommands()
                End If
                ' Save, open-next, search-next and close commands belong only to rows that
                ' represent a whole record, not to child rows.
                If rowView.IsEmploy Then
                    If rowView.EmployView.SaveCommand Is Nothing Then
                        rowView.EmployView.AddSaveCommand()
                    End If
                    If rowView.EmployView.OpenNextCommand Is Nothing Then
                        rowView.EmployView.AddOpenNextCommand()
                    End If
                    If rowView.EmployView.SearchNextCommand Is Nothing Then
                        rowView.EmployView.AddSearchNextCommand()
                    End If
                    If rowView.EmployView.CloseCommand Is Nothing Then
                        rowView.EmployView.AddCloseCommand()
                    End If
                End If
                If rowView.DeleteCommand Is Nothing Then
                    ' Delete is offered on every row view and routed to OnDelete with the view as
                    ' parameter.
                    rowView.AddDeleteCommand(AddressOf OnDelete)
                End If
            End If

            ' Views with children open expanded, and the recursion below repeats this for the
            ' whole subtree.
            If addedView.ChildItems.Count <> 0 Then
                addedView.IsExpanded = True
            End If

            For Each childView As M4View.Client.ComponentView In addedView.ChildItems
                OnAddEmploy(childView)
            Next
        End Sub

        ''' <summary>
        ''' Gibt das spezifischen Employ Control für einen AccessNode zurück.
        ''' </summary>
        Private Function GetEmployControl(ByVal accessNodeKey As String) As IEmployRowComponent
            ' A control registered for the access key takes precedence. Otherwise the generic
            ' EmployControl is used.
            Dim customControl As IEmployRowComponent = ComponentCommons.EmployControls.GetCustomEmployControl(accessNodeKey)
            If customControl Is Nothing Then
                customControl = New EmployControl
            End If
            Return customControl
        End Function

#End Region


#Region "Delete"

        ''' <summary>
        ''' Dispatches the formal command call and call the worker function
        ''' </summary>
        Private Sub OnDelete(ByVal parameter As Object)
            Try
                ' Null and foreign parameter types are turned into exceptions here so that they
                ' reach the same message box as delete failures.
                If parameter Is Nothing Then
                    Throw New ArgumentNullException("parameter")
                End If
                If TypeOf parameter Is EmployRowView Then
                    Delete(DirectCast(parameter, EmployRowView))
                Else
                    Throw New Exception("Exception in ClientsEmployControl.OnDelete. Unexpected parameter type: " + parameter.GetType.ToString)
                End If
            Catch ex As Exception
                MessageView.Show("Exception in OnDelete.OnDeleteClient:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Checks the delete permission, deletes the data and ulls back the deletion in case of error
        ''' </summary>
        Private Sub Delete(ByVal view As EmployRowView)
            Dim message As String
            Try
                ' The delete is checked before asking, so a missing permission or a blocking
                ' reference is reported without a pointless confirmation.
                view.CheckDelete()
                ' Confirmation is asked only when the commons request a dialog. For other settings
                ' the delete runs at once.
                If view.ComponentCommons.DeleteDialogType = DeleteDialogType.ShowDialog Then
                    If MessageView.Show(New M4View.Messaging.MessageData With {
                                .Title = Tools.Resources.GetString("VerbDelete"),
                                .Buttons = M4View.Messaging.MessageButtons.YesNo,
                                .Severity = M4View.Messaging.MessageSeverity.Info,
                                .Message = Tools.Resources.GetString("QustDeleteObject", "[Object]", view.Header)}) = MessageResult.No Then
                        Exit Sub
                    End If
                End If
                view.Delete()

            Catch ex As PermissionException
                message = Tools.Resources.GetString("ExprNoDeletePermission")
                MessageView.Show(message, MessageSeverity.Warning)

            Catch ex As GALNOTIA.DataAdapter.RecordNotFoundException
                message = Tools.Resources.GetString("ExprRecordNotFound")
                MessageView.Show(message, MessageSeverity.Warning)

            Catch ex As ReferenceException
                ' References that prevent deletion are listed in their own dialog instead of a
                ' message.
                Dim refrenceExceptionDialog As New ReferenceExceptionDialog()
                refrenceExceptionDialog.ShowDialog(ex.ReferenceData)

            Catch ex As ValidationException
                Dim resultsDialog As New ValidationResultsDialog()
                message = Tools.Resources.GetString("ExprRecordCannotDeleted")
                resultsDialog.ShowDialog(message, ex.ValidationResults)

            Catch ex As Exception
                ' Unexpected errors go back to OnDelete, which shows them.
                Throw

            End Try
        End Sub

#End Region


#Region "Save"

        ''' <summary>
        ''' Dispatches the formal command call and call the worker function
        ''' </summary>
        Private Sub OnSaveAllEmploys(ByVal parameter As Object)
            Try
                ' Starts at the component view, so every record view in the tree is handled.
                SaveAllEmploys(ComponentView)
            Catch ex As Exception
                MessageView.Show("Exception in TreeEmployComponent.AddEmploy:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        Private Sub SaveAllEmploys(ByVal parentView As M4View.Client.ComponentView)
            ' Depth first: a record view is saved before its descendants, and descendants are
            ' visited whether or not the parent is a record view. Each save may ask for
            ' confirmation on its own.
            For Each childView As M4View.Client.ComponentView In parentView.ChildItems
                If TypeOf childView Is EmployView Then
                    Dim childEmployView As EmployView = DirectCast(childView, EmployView)
                    SaveEmploy(childEmployView)
                End If
                SaveAllEmploys(childView)
            Next
        End Sub

        Private Sub SaveEmploy(ByVal view As EmployView)
            ' Two phases: a check-only pass first, so permission, mandatory-field and validation
            ' problems appear before any dialog. Only after confirmation is the real save run.
            If TrySaveEmploy(view, True) Then
                Select Case ComponentCommons.SaveDialogType
                    Case SaveDialogType.EditedFieldsAsync
                        ' With the edited-fields setting, an edited record shows its changes for
                        ' confirmation. An unedited one asks whether to save an empty record
                        ' instead.
                        If view.EmployRow.IsEmployEdited Then
                            Dim dialog As New EditedFieldsDialog()
                            dialog.ShowDialog(EditedFieldsDialogType.SaveRecord, view)
                            If dialog.MessageResult = M4View.Messaging.MessageResult.Cancel Then
                                Exit Sub
                            End If
                        Else
                            Dim message = Tools.Resources.GetString("QustSaveEmptyRecord", "[Record]", view.Header)
                            If MessageView.Show(message, M4View.Messaging.MessageButtons.OkCancel) = MessageResult.Cancel Then
                                Exit Sub
                            End If
                        End If
                    Case SaveDialogType.ShowDialog
                        Dim message = Tools.Resources.GetString("QustSaveObject", "[Object]", view.Header)
                        ' Other SaveDialogType values fall through without any prompt and save
                        ' directly.
                        If MessageView.Show(message, M4View.Messaging.MessageButtons.OkCancel) = MessageResult.Cancel Then
                            Exit Sub
                        End If
                End Select

                ' The result is ignored because TrySaveEmploy has already shown any failure.
                TrySaveEmploy(view, False)
            End If
        End Sub

        ''' <summary>
        ''' CheckOnly selects between CheckSave and Save. Every exception is caught, shown, and
        ''' turned into False, so callers only need the return value to stop.
        ''' </summary>
        Private Function TrySaveEmploy(ByVal view As EmployView, ByVal checkOnly As Boolean) As Boolean
            Try
                If checkOnly Then
                    view.CheckSave()
                Else
                    view.Save()
                End If
                Return True

            Catch ex As NotNullableFieldsException
                ' Lists the missing mandatory fields through the shared formatter also used by
                ' CloseEmploy.
                HandleNotNullableFieldsException(ex)
                Return False

            Catch ex As M4ComponentsView.EmployElements.PermissionException
                Dim caption = Tools.Resources.GetString("NounSavingRecord")
                Dim message As String = view.Header & ": "
                message += vbCrLf & Tools.Resources.GetString("ExprNoWritePermission")
                MessageView.Show(caption, message, MessageSeverity.Warning)
                Return False

            Catch ex As ValidationException
                Dim resultsDialog As New ValidationResultsDialog()
                Dim message = Tools.Resources.GetString("NounRecordCanNotBeSaved")
                resultsDialog.ShowDialog(message, ex.ValidationResults)
                Return False

            Catch ex As NoEditedFieldsAfterReloadingException
                Dim caption = Tools.Resources.GetString("NounSavingRecord")
                Dim message As String = view.Header & ": "
                message += vbCrLf & ex.Message
                MessageView.Show(caption, message, MessageSeverity.Info)
                Return False

            Catch ex As NoEditedFieldsException
                Dim caption = Tools.Resources.GetString("NounSavingRecord")
                Dim message As String = view.Header & ": "
                message += vbCrLf & ex.Message
                MessageView.Show(caption, message, MessageSeverity.Info)
                Return False

            Catch ex As Exception
                ' Unknown errors are shown with the exception attached and also count as a failed
                ' save.
                MessageView.Show("Exception in TreeEmployComponent.TrySaveEmploy:" & vbCrLf & ex.Message, ex)
                Return False
            End Try
        End Function

#End Region


#Region "Close"

        ''' <summary>
        ''' Wenn die Commands initiert werden alle Objekte geschlossen, die keine Kinder haben 
        ''' (InlineLists und Dialoge werden dann in der Command Funktion geschlossen) 
        ''' </summary>
        Private Sub OnCloseAll(ByVal parameter As Object)
            Try
                ' Starts from the component view, so leaf views across the whole tree are closed.
                CloseChildren(ComponentView)
            Catch ex As Exception
                MessageView.Show("Exception in TreeEmployComponent.OnCloseAllEmploys:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Wenn die Commands initiert werden alle Objekte geschlossen, die keine Kinder haben 
        ''' (InlineLists und Dialoge werden dann in der Command Funktion geschlossen) 
        ''' </summary>
        Public Sub CloseChildren(ByVal parentView As M4View.Client.ComponentView)
            ' Works on the list from GetAllChildItems rather than enumerating ChildItems directly
            ' while closing views.
            Dim childViews As List(Of M4View.Client.ComponentView) = parentView.GetAllChildItems

            For Each view In childViews
                ' Only views without children are closed. Views that still have children are left
                ' open.
                If view.ChildItems.Count = 0 Then
                    If TypeOf view Is EmployView Then
                        ' Record views go through CloseEmploy so unsaved changes are handled;
                        ' other views close directly.
                        CloseEmploy(DirectCast(view, EmployView))
                    Else
                        view.Close()
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Returns True only when the view was actually closed; any refusal, cancel or failed save
        ''' returns False and leaves it open.
        ''' </summary>
        Private Overloads Function CloseEmploy(ByVal view As EmployView) As Boolean
            Try
                ' Checks whether the view may close before any prompt is shown.
                view.CheckClose()

                'Unsaved data
                Dim trySave As Boolean
                ' An edited record follows the save-and-close setting. An unedited one only
                ' follows the plain close setting and is never saved.
                If view.EmployRow.IsEmployEdited Then
                    Select Case ComponentCommons.SaveAndCloseDialogType


                        Case SaveAndCloseDialogType.EditedFieldsAsync
                            Dim dialog As New EditedFieldsDialog()
                            dialog.ShowDialog(EditedFieldsDialogType.SaveAndClose, view)
                            ' A dialog result other than Yes, No or Cancel leaves trySave False,
                            ' so the record closes without saving.
                            Select Case dialog.MessageResult
                                Case MessageResult.Yes
                                    trySave = True
                                Case MessageResult.No
                                    trySave = False
                                Case MessageResult.Cancel
                                    Return False
                            End Select


                        Case SaveAndCloseDialogType.ShowDialog
                            Dim message As String = Tools.Resources.GetString("QustSaveObjectBeforeClosing", "[Object]", view.Header)
                            Select Case MessageView.Show(message, MessageButtons.YesNoCancel)

                                Case MessageResult.Yes
                                    trySave = True

                                Case MessageResult.No
                                    trySave = False

                                Case MessageResult.Cancel
                                    Return False
                            End Select


                        Case SaveAndCloseDialogType.AutoSave
                            ' AutoSave saves without asking; AutoDiscard closes without saving and
                            ' without asking.
                            trySave = True


                        Case SaveAndCloseDialogType.AutoDiscard
                            trySave = False

                    End Select

                Else
                    trySave = False

                    If ComponentCommons.CloseDialogType = CloseDialogType.ShowDialog Then
                        Dim message As String = Tools.Resources.GetString("QustCloseObject",
                                                                          "[Object]", view.Header)
                        If MessageView.Show(message, MessageButtons.OkCancel) = MessageResult.Cancel Then
                            Return False
                        End If
                    End If
                End If
                If trySave Then
                    ' A save that fails keeps the view open, so edited data is not lost by
                    ' closing.
                    If Not TrySaveEmploy(view, False) Then
                        Return False
                    End If
                End If

                ' The open lock is released only after any save succeeded and only for nodes that
                ' use open locks, right before the view closes.
                If AccessModelNode.UseOpenLock Then
                    GALNOTIA.M4App.OpenLockAdapter.RemoveSelfLock(view.EmployRow.M4ID)
                End If
                view.Close()
                Return True

            Catch ex As M4ComponentsView.EmployElements.NotNullableFieldsException
                HandleNotNullableFieldsException(ex)
                Return False

            Catch ex As M4ComponentsView.EmployElements.ValidationException
                Dim resultsDialog As New M4ComponentsWpf.EmployElements.ValidationResultsDialog()
                Dim message As String = Tools.Resources.GetString("ExprRecordCanNotBeClosed")
                resultsDialog.ShowDialog(message, ex.ValidationResults)
                Return False

            Catch ex As Exception
                ' Unexpected errors propagate to the caller, for Close all that is OnCloseAll,
                ' which shows them.
                Throw

            End Try

        End Function


        Private Sub HandleNotNullableFieldsException(ByVal ex As M4ComponentsView.EmployElements.NotNullableFieldsException)
            Dim message As String
            ' One missing field gets a sentence naming it. Several are listed one per line, so
            ' fields "Number" and "Region" produce the lines "- Number" and "- Region" between the
            ' heading and the closing request.
            If ex.NotNullableFields.Count = 1 Then
                'ExprNamedFieldIsMandatory: Das Feld "[FieldName]" ist ein Pflichtfeld.
                message = GALNOTIA.Tools.Resources.GetString("ExprNamedFieldIsMandatory", "[FieldName]", ex.NotNullableFields.Item(0))
                'ExprPleaseAssignValue: Weisen Sie bitte dem Feld einen Wert zu.
                message += vbCrLf & GALNOTIA.Tools.Resources.GetString("ExprPleaseAssignValue")
            Else
                'ExprFollowingFieldsMandatoryColon: Die folgenden Felder sind Pflichtfelder:
                message = GALNOTIA.Tools.Resources.GetString("ExprFollowingFieldsMandatoryColon")
                message += vbCrLf & "- " & String.Join(vbCrLf & "- ", ex.NotNullableFields)
                'ExprPleaseAssignValues: Weisen Sie bitte all diesen Feldern Werte zu.
                message += vbCrLf & vbCrLf & GALNOTIA.Tools.Resources.GetString("ExprPleaseAssignValues")
            End If
            ' The warning is shown here, and callers return False after it.
            M4View.Messaging.MessageView.Show(message, M4View.Messaging.MessageSeverity.Warning)
        End Sub

#End Region


#Region "Event Handler"

        Private Sub TreeEmployComponent_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
            ' Passes a newly set AppModel to the commons as their parent item. A change to Nothing
            ' is not passed on.
            If e.PropertyName = "AppModel" AndAlso AppModel IsNot Nothing Then
                ComponentCommons.ParentItem = AppModel
            End If
        End Sub

#End Region

    End Class

End Namespace
