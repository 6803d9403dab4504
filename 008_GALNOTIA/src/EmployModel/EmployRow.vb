' Models one row in a tree of employ data: each row builds its fields from the field definitions
' of its access node and hangs itself under the matching child node of its parent row. Edit state
' flows upward through event handlers on the rows' edited-row collections, so flags on ancestors
' follow edits made deep in the tree. Validation results are kept per row and copied one level up
' into the parent's aggregate. Edit-lock state lives only on the nearest access root row and is
' read and written through it by every row below. Rows built from stored data need PostReadActions
' after reading; Close unregisters fields, releases the lock and detaches the row.
Option Explicit On
Option Strict On

Imports GALNOTIA.ApplicationModel

Namespace EmployModel
Public Class EmployRow
    Inherits GALNOTIA.ApplicationModel.DataObject

#Region "Constructors"

    ''' <summary>
    ''' Root row without an ID: OnNew gives it a fresh Guid and marks it new. Under Option Strict,
    ''' an AccessModelNode can be passed as the AccessNode argument only if it converts to
    ''' AccessNode by widening.
    ''' </summary>
    Public Sub New(accessModelNode As AccessModelNode)

        OnNew(Nothing, accessModelNode, Nothing)

    End Sub

    ''' <summary>
    ''' Root row with an existing ID: IsNew stays False, so OnNew runs no validation for it.
    ''' </summary>
    Public Sub New(accessModelNode As AccessModelNode, M4ID As Guid)

        OnNew(Nothing, accessModelNode, M4ID)

    End Sub

    ''' <summary>
    ''' Child row without an ID: it is new, gets a fresh Guid and is attached under parentRow.
    ''' </summary>
    Public Sub New(parentRow As EmployRow, accessNode As AccessNode)

        OnNew(parentRow, accessNode, Nothing)

    End Sub

    Public Sub New(parentRow As EmployRow, accessNode As AccessNode, M4ID As Guid)

        OnNew(parentRow, accessNode, M4ID)

    End Sub

    ''' <summary>
    ''' Shared body of all constructors. A Nothing parentRow makes a root row; a Nothing M4ID makes
    ''' a new row.
    ''' </summary>
    Private Sub OnNew(parentRow As EmployRow, accessNode As AccessNode, M4ID As Guid?)

        _AccessNode = accessNode
        ' A supplied ID marks a stored row. Without one, a new Guid is made and IsNew is set
        ' through the property. Going from False to True raises PropertyChanged but does not
        ' register fields with the sister dictionary.
        If M4ID IsNot Nothing Then
            _M4ID = CType(M4ID, Guid)
        Else
            _M4ID = Guid.NewGuid
            IsNew = True
        End If
        Dim rowField As EmployField
        ' One EmployField per field definition of the access node, added in the same order.
        For Each sourceField In AccessNode.Fields
            rowField = New EmployField(sourceField, Me)
            Fields.Add(rowField)
        Next
        ' Looks up the parent's child node by reference equality on AccessNode. All siblings of
        ' the same access node therefore share one EmployNode, which is created on the first such
        ' child.
        Dim EmployChildNode As EmployNode = Nothing
        If parentRow IsNot Nothing Then
            _ParentRow = parentRow
            For Each ChildNode In parentRow.ChildNodes
                If ChildNode.AccessNode Is accessNode Then
                    EmployChildNode = ChildNode
                    Exit For
                End If
            Next
            If EmployChildNode Is Nothing Then
                EmployChildNode = New EmployNode(accessNode, parentRow)
                _ParentRow.ChildNodes.Add(EmployChildNode)
            End If
            EmployChildNode.Rows.Add(Me)
        End If
        ' Only new rows are validated here, both at row level and per field. Stored rows get their
        ' row validation from PostReadActions once their values are in place.
        If IsNew Then
            Validate()
            For Each rowField In Fields
                rowField.Validate()
            Next
        End If

    End Sub
#End Region

#Region "IsNew"
    Private _IsNew As Boolean
    ''' <summary>
    ''' Changing IsNew to False registers this row's own fields with FieldSistersDictionary. New
    ''' rows stay unregistered until then.
    ''' </summary>
    Public Property IsNew As Boolean
        Get
            Return _IsNew
        End Get
        Set(value As Boolean)
            If _IsNew <> value Then
                _IsNew = value
                If _IsNew = False Then
                    AddFieldsToSisters()
                End If
                RaisePropertyChanged(NameOf(IsNew))
            End If
        End Set
    End Property

    ''' <summary>
    ''' For stored rows, which skip both steps in OnNew, this runs row-level validation and sister
    ''' registration. Field-level Validate is not called here.
    ''' </summary>
    Public Sub PostReadActions()

        Validate()
        AddFieldsToSisters()

    End Sub
#End Region

#Region "Header"
    ''' <summary>
    ''' Without a template, the validated formatted values of the header fields are joined with ",
    ''' ". For example, "Smith" and "Anna" give "Smith, Anna", and SingularHeader is used when no
    ''' header field has a value. With a template, each "[AccessKey]" of a header field is replaced.
    ''' A field without a value gets the CharNullValue resource, so "[Name] ([Nr])" with only Name
    ''' set becomes "Smith (" + CharNullValue + ")". Placeholders of other keys stay as they are.
    ''' </summary>
    Public ReadOnly Property Header As String
        Get
            Dim fieldValueList As New List(Of String)
            If AccessNode.HeaderTemplate = "" Then
                For Each field In Fields
                    If field.AccessField.IsHeaderField = True AndAlso field.FieldValue.HasValidatedValue Then
                        fieldValueList.Add(field.FieldValue.ValidatedValueFormattedString)
                    End If
                Next
                If fieldValueList.Count = 0 Then
                    Return AccessNode.SingularHeader
                Else
                    Return String.Join(", ", fieldValueList)
                End If
            Else
                Dim headerText As String = AccessNode.HeaderTemplate
                For Each field In Fields
                    If field.AccessField.IsHeaderField = True Then
                        If field.FieldValue.HasValidatedValue Then
                            headerText = headerText.Replace($"[{field.AccessField.AccessKey}]", field.FieldValue.ValidatedValueFormattedString)
                        Else
                            headerText = headerText.Replace($"[{field.AccessField.AccessKey}]", Tools.Resources.GetString("CharNullValue"))
                        End If
                    End If
                Next
                Return headerText
            End If
        End Get
    End Property
#End Region

#Region "M4ID"
    Private _M4ID As Guid
    Public ReadOnly Property M4ID As Guid
        Get
            Return _M4ID
        End Get
    End Property
#End Region

#Region "M4User"
    Private _M4User As String
    Public Property M4User As String
        Get
            ' Nothing compares equal to "" in Visual Basic, so an unset user is filled from
            ' M4App.UserFullName on first read and cached.
            If _M4User = "" Then
                _M4User = M4App.UserFullName
            End If
            Return _M4User
        End Get
        Set(value As String)
            If _M4User <> value Then
                _M4User = value
                RaisePropertyChanged(NameOf(M4User))
            End If
        End Set
    End Property
#End Region

#Region "IDFields"
    Public ReadOnly Property IDFields As New Dictionary(Of String, Guid)

#End Region

#Region "AccessNode"
    Private _AccessNode As AccessNode
    Public ReadOnly Property AccessNode As AccessNode
        Get
            Return _AccessNode
        End Get
    End Property
#End Region

#Region "ParentRow"
    Private _ParentRow As EmployRow
    Public ReadOnly Property ParentRow As EmployRow
        Get
            Return _ParentRow
        End Get
    End Property
    Public ReadOnly Property IsEmployRootRow As Boolean
        Get
            If ParentRow Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Walks ParentRow to the top of the tree. Employ below returns the same row unless a subclass
    ''' overrides it.
    ''' </summary>
    Public ReadOnly Property EmployRootRow As EmployRow
        Get
            If ParentRow Is Nothing Then
                Return Me
            Else
                Return ParentRow.EmployRootRow
            End If
        End Get
    End Property

    Public ReadOnly Property IsAccessRootRow As Boolean
        Get
            If TypeOf AccessNode Is AccessRootNode Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the nearest row, this one or an ancestor, whose access node is an AccessRootNode.
    ''' Such a row must exist on the parent chain, because the walk follows ParentRow without
    ''' checking it.
    ''' </summary>
    Public ReadOnly Property AccessRootRow As EmployRow
        Get
            If IsAccessRootRow Then
                Return Me
            Else
                Return ParentRow.AccessRootRow
            End If
        End Get
    End Property

#End Region

#Region "ChildRows"
    ''' <summary>
    ''' Holds one EmployNode per child access node, each carrying the child rows that OnNew
    ''' attached.
    ''' </summary>
    Public ReadOnly Property ChildNodes As New EmployNodes
#End Region

#Region "Employ"
    Public Overridable ReadOnly Property Employ As EmployRow
        Get
            If ParentRow Is Nothing Then
                Return Me
            Else
                Return ParentRow.Employ
            End If
        End Get
    End Property

#End Region

#Region "Fields"

    Private WithEvents _Fields As EmployFields
    ''' <summary>
    ''' Created on first access. WithEvents lets collection changes refresh Header for bound views.
    ''' </summary>
    Public ReadOnly Property Fields As EmployFields
        Get
            If _Fields Is Nothing Then
                _Fields = New EmployFields
            End If
            Return _Fields
        End Get
    End Property

    Private Sub OnFieldsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Fields.CollectionChanged

        RaisePropertyChanged(NameOf(EmployFields))
        RaisePropertyChanged(NameOf(Header))

    End Sub

    ''' <summary>
    ''' Searches this row's fields first, then descendant rows depth-first. Returns the first field
    ''' whose DataField Guid matches, or Nothing.
    ''' </summary>
    Public Function GetField(dataFieldID As Guid) As EmployField

        Dim EmployFields As List(Of EmployField) = GetAllChildFields()
        For Each field In EmployFields
            If field.AccessField.DataField.Guid = dataFieldID Then
                Return field
            End If
        Next
        Return Nothing

    End Function

    Public Function GetAllChildFields() As List(Of EmployField)

        Dim ChildFields As New List(Of EmployField)
        AddChildFields(ChildFields)
        Return ChildFields

    End Function

    ''' <summary>
    ''' Pre-order walk: this row's fields, then each child row's subtree in node and row order.
    ''' </summary>
    Private Sub AddChildFields(childFields As List(Of EmployField))

        childFields.AddRange(Fields)
        For Each employNode In ChildNodes
            For Each ChildEmployRow In employNode.Rows
                ChildEmployRow.AddChildFields(childFields)
            Next
        Next

    End Sub

#Region "FieldsValueChanged"

    Public Delegate Sub FieldsValueChangedEventHandler(employRow As EmployRow, employField As EmployField, sender As Object)
    Public Event FieldsValueChanged As FieldsValueChangedEventHandler

    ''' <summary>
    ''' Forwards a field's validated-value change to FieldsValueChanged subscribers and refreshes
    ''' Header, since the header text is built from validated values.
    ''' </summary>
    Public Sub OnFieldValidatedValueChanged(employField As EmployField, sender As Object)

        RaiseEvent FieldsValueChanged(Me, employField, sender)
        RaisePropertyChanged(NameOf(Header))

    End Sub


#End Region

#End Region

#Region "EditedFields"

    Private _HasEditedFields As Boolean
    Public Property HasEditedFields As Boolean
        Get
            Return _HasEditedFields
        End Get
        Set(value As Boolean)
            If _HasEditedFields <> value Then
                _HasEditedFields = value
                RaisePropertyChanged(NameOf(HasEditedFields))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not filled in this class. OnFieldEditedChanged must run after each change so the flags and
    ''' edited-row lists below stay in step.
    ''' </summary>
    Public ReadOnly Property EditedFields As New EmployFields

    ''' <summary>
    ''' The row adds or removes itself in its own EditedEmployRows and in its access root's
    ''' EditedAccessRootRows. The handlers then carry the change upward. For an edit in grandchild C
    ''' under B under A: C joins C's list, which sets C.IsEmployEdited and adds C to B's list. B's
    ''' handler then adds B to A's list.
    ''' </summary>
    Public Sub OnFieldEditedChanged()

        If EditedFields.Count = 0 Then
            HasEditedFields = False
        Else
            HasEditedFields = True
        End If
        If HasEditedFields = True Then
            If EditedEmployRows.Contains(Me) = False Then
                EditedEmployRows.Add(Me)
            End If
            If AccessRootRow.EditedAccessRootRows.Contains(Me) = False Then
                AccessRootRow.EditedAccessRootRows.Add(Me)
            End If
        Else
            If EditedEmployRows.Contains(Me) = True Then
                EditedEmployRows.Remove(Me)
            End If
            If AccessRootRow.EditedAccessRootRows.Contains(Me) = True Then
                AccessRootRow.EditedAccessRootRows.Remove(Me)
            End If
        End If

    End Sub

    Private WithEvents _EditedEmployRows As EmployRows
    Public ReadOnly Property EditedEmployRows As EmployRows
        Get
            If _EditedEmployRows Is Nothing Then
                _EditedEmployRows = New EmployRows
            End If
            Return _EditedEmployRows
        End Get
    End Property

    ''' <summary>
    ''' A row appears in its parent's list while its own list is non-empty. The parent is cleared
    ''' only when its last entry leaves, so a sibling's edits keep ancestors marked.
    ''' </summary>
    Private Sub OnEditedEmployRowsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _EditedEmployRows.CollectionChanged

        IsEmployEdited = Not (EditedEmployRows.Count = 0)
        If ParentRow IsNot Nothing Then
            If IsEmployEdited = True Then
                If ParentRow.EditedEmployRows.Contains(Me) = False Then
                    ParentRow.EditedEmployRows.Add(Me)
                End If
            Else
                If ParentRow.EditedEmployRows.Contains(Me) = True Then
                    ParentRow.EditedEmployRows.Remove(Me)
                End If
            End If
        End If

    End Sub

    Private _IsEmployEdited As Boolean
    Public Property IsEmployEdited As Boolean
        Get
            Return _IsEmployEdited
        End Get
        Set(value As Boolean)
            If value <> _IsEmployEdited Then
                _IsEmployEdited = value
                RaisePropertyChanged(NameOf(IsEmployEdited))
            End If
        End Set
    End Property

    Private WithEvents _EditedAccessRootRows As EmployRows
    Public ReadOnly Property EditedAccessRootRows As EmployRows
        Get
            If _EditedAccessRootRows Is Nothing Then
                _EditedAccessRootRows = New EmployRows
            End If
            Return _EditedAccessRootRows
        End Get
    End Property

    ''' <summary>
    ''' Each add or remove recomputes IsAccessRootEdited from the count.
    ''' </summary>
    Private Sub OnEditedAccessRootRowsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _EditedAccessRootRows.CollectionChanged

        IsAccessRootEdited = Not (EditedAccessRootRows.Count = 0)

    End Sub

    Private _IsAccessRootEdited As Boolean
    Public Property IsAccessRootEdited As Boolean
        Get
            Return _IsAccessRootEdited
        End Get
        Set(value As Boolean)
            If _IsAccessRootEdited <> value Then
                _IsAccessRootEdited = value
                ' When the last edited row under this access root clears, the edit lock is
                ' released automatically.
                If _IsAccessRootEdited = False Then
                    RemoveEditLock()
                End If
                RaisePropertyChanged(NameOf(IsAccessRootEdited))
            End If
        End Set
    End Property

#End Region

#Region "UserNodeOption"

    Public ReadOnly Property ReadPermission As Boolean
        Get
            Return AccessNode.ReadPermission(Me)
        End Get
    End Property

    Public ReadOnly Property WritePermission As Boolean
        Get
            Return AccessNode.WritePermission(Me)
        End Get
    End Property

    ''' <summary>
    ''' True if this row or any descendant row is writable. The depth-first search stops at the
    ''' first writable row.
    ''' </summary>
    Public ReadOnly Property EmployWritePermission As Boolean
        Get
            If AccessNode.WritePermission(Me) = True Then
                Return True
            Else
                For Each childNode In ChildNodes
                    For Each childRow In childNode.Rows
                        If childRow.EmployWritePermission Then
                            Return True
                        End If
                    Next
                Next
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ExportPermission As Boolean
        Get
            Return AccessNode.ExportPermission(Me)
        End Get
    End Property

    Public ReadOnly Property HistoryPermission As Boolean
        Get
            Return AccessNode.HistoryPermission(Me)
        End Get
    End Property

    Public ReadOnly Property DeletePermission As Boolean
        Get
            If AccessNode.IsAccessRootNodeType AndAlso AccessNode.AccessRootNode.ParentIsChildNode Then
                ' It is forbidden to delete a child of a Childnode. 
                Return False
            Else
                Return AccessNode.DeletePermission(Me)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Computed on first read from the whole subtree's fields and then kept for the row's lifetime.
    ''' Later changes to fields or child rows do not recompute it.
    ''' </summary>
    Private _CanReadAnyChildField As Boolean?
    Public ReadOnly Property CanReadAnyChildField As Boolean
        Get
            If _CanReadAnyChildField Is Nothing Then
                For Each field In GetAllChildFields()
                    If field.ReadPermission = True Then
                        _CanReadAnyChildField = True
                        Exit For
                    End If
                Next
                If _CanReadAnyChildField Is Nothing Then
                    _CanReadAnyChildField = False
                End If
            End If
            Return CBool(_CanReadAnyChildField)
        End Get
    End Property
#End Region

#Region "Locking"

    ''' <summary>
    ''' Only the access root row's copies are used; every row reads and writes them through
    ''' AccessRootRow.
    ''' </summary>
    Private _ForeignEditLock As DataAdapter.LockData
    Private _EditLockType As LockType

    ''' <summary>
    ''' The value is stored on the access root, but PropertyChanged is raised on the row whose
    ''' setter ran.
    ''' </summary>
    Public Property ForeignEditLock As DataAdapter.LockData
        Get
            Return AccessRootRow._ForeignEditLock
        End Get
        Set(value As DataAdapter.LockData)
            AccessRootRow._ForeignEditLock = value
            RaisePropertyChanged(NameOf(ForeignEditLock))
        End Set
    End Property
    Public Property EditLockType As LockType
        Get
            Return AccessRootRow._EditLockType
        End Get
        Set(value As LockType)
            If AccessRootRow._EditLockType <> value Then
                AccessRootRow._EditLockType = value
                RaisePropertyChanged(NameOf(EditLockType))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Marks the lock as Self and clears lock-related validation results across the access root's
    ''' whole subtree. Then, for an access root that is not new, the row is reloaded through
    ''' EmployReader with the given sender.
    ''' </summary>
    Public Sub SetSelfEditLock(sender As Object)

        EditLockType = LockType.Self
        AccessRootRow.RemoveLockValidationResults()
        If Not AccessRootRow.IsNew Then
            DataAdapter.EmployReader.ReloadEmployRow(AccessRootRow, sender)
        End If
    End Sub

    ''' <summary>
    ''' Only a Foreign lock is rechecked. The adapter is asked for the lock on the access root's ID,
    ''' and the row switches to Self if it now holds that lock.
    ''' </summary>
    Public Sub RefreshForeignLock()

        If EditLockType = LockType.Foreign Then
            If M4App.EditLockAdapter.GetOrSetLock(AccessRootRow.M4ID).IsSelfLock Then
                SetSelfEditLock(Me)
            End If
        End If

    End Sub
    ''' <summary>
    ''' A self lock, taken on the access root row, is released in the adapter, and a foreign lock
    ''' record is dropped. In every case the type ends as None.
    ''' </summary>
    Public Sub RemoveEditLock()
        If EditLockType = LockType.Self Then
            M4App.EditLockAdapter.RemoveSelfLock(AccessRootRow.M4ID)
        ElseIf EditLockType = LockType.Foreign Then
            ForeignEditLock = Nothing
        End If
        ' Reached from Close and whenever IsAccessRootEdited turns False; the property raises a
        ' change only if the type was not already None.
        EditLockType = LockType.None

    End Sub

    Public Sub RemoveLockValidationResults()

        For Each field In GetAllChildFields()
            field.RemoveLockValidationResults()
        Next

    End Sub

#End Region

#Region "Delete"

    Public Event HasBeenDeleted()

    ''' <summary>
    ''' The writer runs first, so if it throws, HasBeenDeleted is not raised. The row is not
    ''' detached from the tree here.
    ''' </summary>
    Public Sub Delete()
        DataAdapter.EmployWriter.DeleteEmployRow(Me)
        RaiseEvent HasBeenDeleted()
    End Sub

#End Region

#Region "Save"

    Public Sub Save()

        DataAdapter.EmployWriter.WriteEmployRows(Me)

    End Sub

#End Region

#Region "Close"


    ''' <summary>
    ''' Order: unregister the fields of the whole subtree, release the lock, then detach from edited
    ''' lists and the parent's node.
    ''' </summary>
    Public Sub Close()
        RemoveFieldsFromSisters()
        RemoveEditLock()
        RemoveFromEmployTree()
    End Sub

    Public Sub RemoveFromEmployTree()

        ' Edited state is cleared before detaching so the handlers can still reach ParentRow and
        ' update the ancestors' lists. An EmployNode left empty stays in the parent's ChildNodes.
        RemoveMeFromEdited()
        If ParentRow IsNot Nothing Then
            For Each employNode In ParentRow.ChildNodes
                If employNode.Rows.Contains(Me) Then
                    employNode.Rows.Remove(Me)
                    Exit For
                End If
            Next
        End If

    End Sub

#Region "RemoveMeFromEditetd"

    ''' <summary>
    ''' Post-order: each child clears itself first, and its handler removes it from this row's
    ''' EditedEmployRows before this row clears its own entries.
    ''' </summary>
    Private Sub RemoveMeFromEdited()

        For Each employNode In ChildNodes
            For Each employRow In employNode.Rows
                employRow.RemoveMeFromEdited()
            Next
        Next

        If EditedEmployRows.Contains(Me) Then
            EditedEmployRows.Remove(Me)
        End If
        If EditedAccessRootRows.Contains(Me) Then
            EditedAccessRootRows.Remove(Me)
        End If

    End Sub

#End Region

    Public Function HasEditedChildRows() As Boolean

        ' An access root under a child node counts as having edited child rows when its parent row
        ' is edited; this branch reads ParentRow. Otherwise it relies on EditedEmployRows, which
        ' includes the row itself once its own fields are edited.
        If IsAccessRootRow AndAlso AccessNode.AccessRootNode.ParentIsChildNode AndAlso ParentRow.IsEmployEdited Then
            Return True
        ElseIf EditedEmployRows.Count <> 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns one EditedFieldsNode per row in the subtree that has edited fields, in pre-order,
    ''' labelled with that row's Header. Rows with no edited fields are left out.
    ''' </summary>
    Public Function GetEditedFieldsNodes() As List(Of EditedFieldsNode)

        Dim EditedFieldsNodeList As New List(Of EditedFieldsNode)
        AddEditedFields(EditedFieldsNodeList)
        Return EditedFieldsNodeList

    End Function

    Private Sub AddEditedFields(editedFields As List(Of EditedFieldsNode))

        AddEditedFields(Me, editedFields)
        For Each employNode In ChildNodes
            For Each ChildEmployRow In employNode.Rows
                ChildEmployRow.AddEditedFields(editedFields)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Shared overload, told apart from the instance one by its extra row parameter.
    ''' </summary>
    Private Shared Sub AddEditedFields(row As EmployRow, editedFields As List(Of EditedFieldsNode))

        If row.EditedFields.Count <> 0 Then
            Dim EditedFieldsNode As New EditedFieldsNode With {
                .Header = row.Header
            }
            EditedFieldsNode.Fields.AddRange(row.EditedFields)
            editedFields.Add(EditedFieldsNode)
        End If

    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' The validation objects come from the access node and serve every row of that node. EmployRow
    ''' must therefore be set to this row right before each Validate call.
    ''' </summary>
    Public Sub Validate()

        If AccessNode.Validations.IsEmpty = False Then
            For Each Validation In AccessNode.SelectedValidations
                Validation.EmployRow = Me
                Validation.Validate()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Row-level results; AddResult and RemoveResult keep it free of duplicates.
    ''' </summary>
    Private validationResults As New ValidationResults

    Public Sub AddResult(validationResult As ValidationResult)

        If validationResults.Contains(validationResult) = False Then
            validationResults.Add(validationResult)
        End If

    End Sub

    Public Sub RemoveResult(validationResult As ValidationResult)

        If validationResults.Contains(validationResult) = True Then
            validationResults.Remove(validationResult)
        End If

    End Sub

    Private allValidationResults As New ValidationResults
    ''' <summary>
    ''' Adds the result to this row's aggregate and updates ContainsValidationResults. The parent
    ''' copy goes straight into the parent's set, one level only, so the parent's flag and rows
    ''' further up are not touched by this call.
    ''' </summary>
    Public Sub AddToAllValidationResults(validationResult As ValidationResult)

        If allValidationResults.Contains(validationResult) = False Then
            allValidationResults.Add(validationResult)
            ContainsValidationResults = allValidationResults.Count <> 0
        End If
        If ParentRow IsNot Nothing AndAlso ParentRow.allValidationResults.Contains(validationResult) = False Then
            ParentRow.allValidationResults.Add(validationResult)
        End If

    End Sub

    Public Sub RemoveFromAllValidationResults(validationResult As ValidationResult)

        If allValidationResults.Contains(validationResult) = True Then
            allValidationResults.Remove(validationResult)
            ContainsValidationResults = allValidationResults.Count <> 0
        End If
        If ParentRow IsNot Nothing AndAlso ParentRow.allValidationResults.Contains(validationResult) = True Then
            ParentRow.allValidationResults.Remove(validationResult)
        End If

    End Sub

    Private _ContainsValidationResults As Boolean
    Public Property ContainsValidationResults As Boolean
        Get
            Return _ContainsValidationResults
        End Get
        Set(value As Boolean)
            If value <> _ContainsValidationResults Then
                _ContainsValidationResults = value
                RaisePropertyChanged(NameOf(ContainsValidationResults))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a new collection, so callers can change the result without altering the row's
    ''' aggregate.
    ''' </summary>
    Public Function GetAllValidationResults() As ValidationResults

        Dim values As New ValidationResults
        values.AddRange(allValidationResults)
        Return values

    End Function

    ''' <summary>
    ''' Scans the aggregate, which holds this row's results plus those its children copied in, and
    ''' stops at the first result that blocks saving.
    ''' </summary>
    Public Function ContainsNoSavingValidation() As Boolean

        For Each result In allValidationResults
            If result.NoSaving Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Function NoSavingValidationResults() As ValidationResults

        Dim NoSavingValidationResultsList As New ValidationResults
        For Each result In allValidationResults
            If result.NoSaving = True Then
                NoSavingValidationResultsList.Add(result)
            End If
        Next
        Return NoSavingValidationResultsList

    End Function

    ''' <summary>
    ''' Same scan as above, but for results that block deleting.
    ''' </summary>
    Public Function ContainsNoDeletingValidation() As Boolean

        For Each result In allValidationResults
            If result.NoDeleting Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Function NoDeletingValidationResults() As ValidationResults

        Dim NoDeletingValidationResultsList As New ValidationResults
        For Each result In allValidationResults
            If result.NoDeleting = True Then
                NoDeletingValidationResultsList.Add(result)
            End If
        Next
        Return NoDeletingValidationResultsList

    End Function

    ''' <summary>
    ''' Same scan, for results that block closing; the matching list follows in
    ''' NoClosingValidationResults.
    ''' </summary>
    Public Function ContainsNoClosingValidation() As Boolean

        For Each result In allValidationResults
            If result.NoClosing Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Function NoClosingValidationResults() As ValidationResults

        Dim NoClosingValidationResultsList As New ValidationResults
        For Each result In allValidationResults
            If result.NoClosing = True Then
                NoClosingValidationResultsList.Add(result)
            End If
        Next
        Return NoClosingValidationResultsList

    End Function

#End Region


    ''' <summary>
    ''' Registers only this row's own fields, while RemoveFieldsFromSisters below unregisters every
    ''' field in the subtree.
    ''' </summary>
    Private Sub AddFieldsToSisters()

        For Each field In Fields
            FieldSistersDictionary.AddEmployField(field)
        Next

    End Sub

    Private Sub RemoveFieldsFromSisters()

        For Each field In GetAllChildFields()
            FieldSistersDictionary.RemoveEmployField(field)
        Next

    End Sub
End Class

End Namespace
