' Models one editable field of a row, linking its access definition, its value object and the
' validation results attached to it. Value changes move upward: the value object raises events,
' this field handles them, then keeps the row's edited-field list and its collection of all
' validation results in step. Validation runs the selected validations against this field. The
' results are stored locally and mirrored into the value's messages. Permissions are not stored
' here; each read asks the access field about the current row.
Imports GALNOTIA.ApplicationModel

Namespace EmployModel

    Public Class EmployField
        Inherits DataObject

        Public ReadOnly Property AccessField As AccessField

        Public ReadOnly Property Row As EmployRow

        Public Sub New(accessField As AccessField, row As EmployRow)
            _AccessField = accessField
            _Row = row
        End Sub

        ''' <summary>
        ''' Declared WithEvents so that the Handles clauses below attach to whichever value object
        ''' is currently assigned, including one set through the FieldValue setter.
        ''' </summary>
        Private WithEvents _FieldValue As ValueObject

        Public Property FieldValue As ValueObject
            Get
                ' The value is created lazily. Default values are applied only for new rows, so
                ' existing rows keep whatever is loaded into the value later.
                If _FieldValue Is Nothing Then
                    _FieldValue = New ValueObject(Me)

                    If Row.IsNew Then _FieldValue.SetDefaultValue()
                End If

                Return _FieldValue
            End Get
            Set(value As ValueObject)
                ' Assigning Nothing makes the next read build a fresh value. That value gets
                ' defaults again only if the row is still new.
                _FieldValue = value
                RaisePropertyChanged("FieldValue")
            End Set
        End Property

        Private Sub OnFieldValuePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _FieldValue.PropertyChanged

            Select Case e.PropertyName
                ' Keeps Row.EditedFields free of duplicates. The row is notified on every IsEdited
                ' change, even when the list already matched.
                Case "IsEdited"
                    If FieldValue.IsEdited Then
                        If Not Row.EditedFields.Contains(Me) Then Row.EditedFields.Add(Me)
                    Else
                        If Row.EditedFields.Contains(Me) Then Row.EditedFields.Remove(Me)
                    End If
                    Row.OnFieldEditedChanged()
            End Select

        End Sub

        Private Sub OnFieldValueValidatedValueChanged(field As EmployField, sender As Object) Handles _FieldValue.ValidatedValueChanged
            ' The property name uses a dotted path so that bindings to the nested ValidatedValue
            ' are refreshed. The row is then told which field changed.
            RaisePropertyChanged("FieldValue.ValidatedValue")
            Row.OnFieldValidatedValueChanged(Me, sender)
        End Sub

        Public Property SelectedItem As SelectionItem
            Get
                Return _SelectedItem
            End Get
            Set(value As SelectionItem)
                _SelectedItem = value
                RaisePropertyChanged("SelectedItem")
            End Set
        End Property
        Private _SelectedItem As SelectionItem

        Public ReadOnly Property ReadPermission As Boolean
            Get
                ' Evaluated on every read against the owning row, so permission changes on the row
                ' take effect without caching.
                Return AccessField.ReadPermission(Row)
            End Get
        End Property

        Public ReadOnly Property WritePermission As Boolean
            Get
                Return AccessField.WritePermission(Row)
            End Get
        End Property

        Public ReadOnly Property ExportPermission As Boolean
            Get
                Return AccessField.ExportPermission(Row)
            End Get
        End Property

        Public ReadOnly Property HistoryPermission As Boolean
            Get
                Return AccessField.HistoryPermission(Row)
            End Get
        End Property

        Public Sub Validate()
            ' Returns without doing anything when the field has no validations. Otherwise each
            ' selected validation is pointed at this field before it runs.
            If AccessField.Validations.IsEmpty Then Exit Sub

            For Each validation In AccessField.SelectedValidations
                validation.EmployField = Me
                validation.Validate()
            Next

        End Sub

        Private ReadOnly Property ValidationResults As ValidationResults
            Get
                If _ValidationResults Is Nothing Then
                    _ValidationResults = New ValidationResults
                End If
                Return _ValidationResults
            End Get
        End Property
        Private _ValidationResults As ValidationResults

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only DataValidationResult entries that report IsValid = False make the field
                ' invalid. Other result kinds, such as lock results, are ignored, and an empty
                ' list counts as valid.
                For Each result In ValidationResults
                    If TypeOf result Is ApplicationModel.DataValidationResult AndAlso Not CType(result, ApplicationModel.DataValidationResult).IsValid Then
                        Return False
                    End If
                Next

                Return True

            End Get
        End Property

        Public Sub AddResult(validationResult As ValidationResult)
            If validationResult Is Nothing Then Throw New ArgumentNullException("validationResult")
            ' A duplicate result is not added twice and raises no change. It is still forwarded to
            ' the row when it is not FieldInfoOnly.
            If Not ValidationResults.Contains(validationResult) Then
                ValidationResults.Add(validationResult)
                FieldValue.AddValidationMessage(validationResult)
                RaisePropertyChanged("IsValid")
            End If

            ' Results that block saving, closing or deleting are also registered on the row. Pure
            ' information results stay on the field.
            If Not validationResult.FieldInfoOnly Then Row.AddToAllValidationResults(validationResult)

        End Sub

        Public Sub RemoveResult(validationResult As ValidationResult)
            If validationResult Is Nothing Then Throw New ArgumentNullException("validationResult")
            If ValidationResults.Contains(validationResult) Then
                ValidationResults.Remove(validationResult)
                FieldValue.RemoveExceptionMessage(validationResult)
                RaisePropertyChanged("IsValid")
            End If

            If Not validationResult.FieldInfoOnly Then Row.RemoveFromAllValidationResults(validationResult)

        End Sub

        ''' <summary>
        ''' The matches are collected first because RemoveResult changes ValidationResults, and
        ''' removing items from a List while iterating it with For Each would throw.
        ''' </summary>
        Public Sub RemoveLockValidationResults()
            Dim toRemove As New List(Of ValidationResult)

            For Each result In ValidationResults
                If TypeOf result Is LockValidationResult Then toRemove.Add(result)
            Next

            For Each result In toRemove
                RemoveResult(result)
            Next
        End Sub

    End Class


End Namespace
