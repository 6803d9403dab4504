Namespace EmployElements

    ''' <summary>
    ''' Navigation node of a whole record. The search it was opened from, if any, serves the
    ''' open-next and search-next commands.
    ''' </summary>
    Public Class EmployView
        Inherits EmployRowView

        ''' <summary>
        ''' The base constructor builds the whole row subtree. Search is Nothing when the record was
        ''' not opened from a search result, and then the open-next and search-next commands are
        ''' hidden.
        ''' </summary>
        Public Sub New(componentView As ComponentView, employRow As EmployRow, search As Search, componentCommons As ComponentCommons)
            MyBase.New(componentView, employRow, componentCommons)
            Me.Search = search
        End Sub

        Public ReadOnly Property Search As Search

        ''' <summary>Adds the new-record command of an access model node when the user may add records.</summary>
        Public Shared Sub AddNewRecordCommand(accessModelNode As AccessModelNode, componentView As ComponentView, addFunction As ICommandFunction)
            ' Without add permission no command is added. The command carries no Parameter, so
            ' addFunction must know its node by other means.
            If accessModelNode.CanAdd Then
                componentView.ContextMenuItems.Add(New CommandView(addFunction) With {
                    .Header = Tools.Resources.GetString("VerbNewObject", "[Object]", accessModelNode.SingularHeader),
                    .Icon = "NewIcon"})
            End If
        End Sub

#Region "Save"

        ''' <summary>
        ''' Throws PermissionException without write permission, NoEditedFieldsException for a stored
        ''' record without edits, NotNullableFieldsException for required fields without a value and
        ''' ValidationException for results that forbid saving.
        ''' </summary>
        Public Sub CheckSave()
            ' Permission is checked first, so a user without write permission gets
            ' PermissionException even for an unedited record.
            If Not EmployRow.EmployWritePermission Then
                Throw New PermissionException(Tools.Resources.GetString("ExprNoWritePermission"))
            End If
            ' A new record may be saved without edits; only a stored record needs edited fields.
            If Not EmployRow.IsNew AndAlso Not EmployRow.IsEmployEdited Then
                Throw New NoEditedFieldsException
            End If
            ' All required fields without a validated value are gathered before throwing. With
            ' empty required fields "Name" and "City", a single exception lists both headers.
            Dim notNullableFields = EmployRow.GetAllChildFields().
                Where(Function(field) Not field.AccessField.DataField.DataProperties.IsNullable AndAlso Not field.FieldValue.HasValidatedValue).
                Select(Function(field) field.AccessField.Header).ToList()
            If notNullableFields.Count <> 0 Then
                Throw New NotNullableFieldsException(notNullableFields)
            End If
            ' Saving validation runs last, so it is reached only once permission, edits and
            ' required fields pass.
            If EmployRow.ContainsNoSavingValidation Then
                Throw New ValidationException(EmployRow.NoSavingValidationResults)
            End If
        End Sub

        ''' <summary>Writes the record's new and edited rows.</summary>
        Public Sub Save()
            ' Save repeats the edit check with its own exception type, so a caller can tell this
            ' case apart from CheckSave's NoEditedFieldsException.
            If Not EmployRow.IsNew AndAlso Not EmployRow.IsEmployEdited Then
                Throw New NoEditedFieldsAfterReloadingException
            End If
            EmployRow.Save()
        End Sub

        Public ReadOnly Property SaveCommand As CommandView

        Public Sub AddSaveCommand()
            ' The lambda ignores the parameter and calls the SaveEmploy callback. That callback
            ' must be set in ComponentCommons before the command runs.
            _SaveCommand = AddCommand("VerbSave", "SaveIcon", Sub(parameter) ComponentCommons.SaveEmploy.Invoke(Me))
        End Sub

#End Region

#Region "Close"

        ''' <summary>Throws ValidationException for results that forbid closing.</summary>
        Public Sub CheckClose()
            ' Only closing validation is checked here.
            If EmployRow.ContainsNoClosingValidation Then
                Throw New ValidationException(EmployRow.NoClosingValidationResults)
            End If
        End Sub

        Public ReadOnly Property CloseCommand As CommandView

        Public Sub AddCloseCommand()
            ' CloseEmploy returns whether the record closed, and this command ignores that result.
            _CloseCommand = AddCommand("VerbClose", "CloseIcon", Sub(parameter) ComponentCommons.CloseEmploy.Invoke(Me))
        End Sub

#End Region

#Region "Open next, search next"

        Public ReadOnly Property OpenNextCommand As CommandView

        ''' <summary>Closes the record and opens the one after it in the search result.</summary>
        Public Sub AddOpenNextCommand()
            ' The command is always added, and only its visibility depends on Search. If it runs
            ' without a search, the NullReferenceException is caught and shown.
            _OpenNextCommand = AddCommand("VerbOpenNext", "OpenNextIcon", AddressOf OnOpenNext)
            OpenNextCommand.IsVisible = Search IsNot Nothing
        End Sub

        Private Sub OnOpenNext(parameter As Object)
            Try
                ' The record is located in the result by comparing each row's M4ID, converted by
                ' the node's DB adapter, with this row's M4ID. For IDs A, B, C with B open, index
                ' is 1 and C is opened. If the record is last or not found, nothing opens and it
                ' stays open.
                Dim rows = Search.Result.Rows
                Dim index = 0
                Do While index < rows.Count AndAlso Search.AccessModelNode.DataNode.DBAdapter.ConvertToGuid(rows(index)("M4ID")) <> EmployRow.M4ID
                    index += 1
                Loop
                ' AndAlso calls CloseEmploy only when a next row exists, and the next row opens
                ' only if the close succeeded. Parent still holds the old parent after closing, so
                ' the next record opens at the same place in the tree.
                If index + 1 < rows.Count AndAlso ComponentCommons.CloseEmploy.Invoke(Me) Then
                    ComponentCommons.ReadEmploy.Invoke(rows(index + 1), Search, Parent)
                End If
            Catch ex As Exception
                M4View.Messaging.MessageView.Show("Exception in EmployView.OnOpenNext:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        Public ReadOnly Property SearchNextCommand As CommandView

        ''' <summary>Closes the record, runs its search again and opens the first record found.</summary>
        Public Sub AddSearchNextCommand()
            _SearchNextCommand = AddCommand("VerbSearchNext", "SearchNextIcon", AddressOf OnSearchNext)
            SearchNextCommand.IsVisible = Search IsNot Nothing
        End Sub

        Private Sub OnSearchNext(parameter As Object)
            Try
                If ComponentCommons.CloseEmploy.Invoke(Me) Then
                    ' The same Search object is read again after the record closes. Rows(0) can be
                    ' the record just closed, if it still matches the search.
                    Search.RefreshOnly = True
                    SearchView.GetSearchReader(Search.AccessModelNode).ReadSearchResult(Search)
                    If Search.Result.Rows.Count <> 0 Then ComponentCommons.ReadEmploy.Invoke(Search.Result.Rows(0), Search, Parent)
                End If
            Catch ex As Exception
                M4View.Messaging.MessageView.Show("Exception in EmployView.OnSearchNext:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' This is the shared helper for the four record commands: it takes the header from
        ''' resources and appends the command to the context menu in call order.
        ''' </summary>
        Private Function AddCommand(headerKey As String, icon As String, commandFunction As ICommandFunction) As CommandView
            Dim command As New CommandView(commandFunction) With {
                .Header = Tools.Resources.GetString(headerKey),
                .Icon = icon}
            ContextMenuItems.Add(command)
            Return command
        End Function

    End Class

End Namespace
