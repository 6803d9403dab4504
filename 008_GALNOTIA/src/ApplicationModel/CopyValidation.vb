Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    ''' <summary>
    ''' Copies this field's value, after replacements and an optional digit filter, into another
    ''' field of the same row. While the copy field is edited, an informational result is shown on
    ''' this field.
    ''' </summary>
    <DataContract()>
    Public Class CopyValidation
        Inherits FieldValidation

        ''' <summary>
        ''' Set in Validate and used by every later handler.
        ''' </summary>
        Private CopyField As EmployField
        Private copyResult As ValidationResult

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("CopyValidation")>
        <Description("Key of 'EmployField' to store the numeric copy in.")>
        Public Property CopyFieldKey As String
            Get
                Return _CopyFieldKey
            End Get
            Set(ByVal value As String)
                _CopyFieldKey = value
                RaisePropertyChanged("CopyFieldKey")
            End Set
        End Property
        Private _CopyFieldKey As String

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("CopyValidation")>
        <Description("Set to true, to remove all non numeric chars.")>
        Public Property OnlyNumericValues As Boolean
            Get
                Return _OnlyNumericValues
            End Get
            Set(ByVal value As Boolean)
                _OnlyNumericValues = value
                RaisePropertyChanged("OnlyNumericValues")
            End Set
        End Property
        Private _OnlyNumericValues As Boolean

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property ReplaceValuesData As ValidationReplaceValues
            Get
                If _ReplaceValues Is Nothing OrElse _ReplaceValues.IsEmpty Then
                    Return Nothing
                Else
                    Return _ReplaceValues
                End If
            End Get
            Set(ByVal value As ValidationReplaceValues)
                _ReplaceValues = value
                RaisePropertyChanged("ValidationReplaceValue")
                RaisePropertyChanged("ReplaceValues")
            End Set
        End Property
        Private _ReplaceValues As ValidationReplaceValues

        <System.Runtime.Serialization.IgnoreDataMember()>
        <Browsable(True)>
        <Category("CopyValidation")>
        <Description("Value pairs to replace when getting value for copy field.")>
        Public ReadOnly Property ReplaceValues As ValidationReplaceValues
            Get
                If _ReplaceValues Is Nothing Then _ReplaceValues = New ValidationReplaceValues(Me)
                Return _ReplaceValues
            End Get
        End Property

        Protected Overrides Sub Validate()
            ''' <summary>
            ''' Set an exception result if key of copy field is undefined or copy field cannot be found.
            ''' </summary>
            ''' <remarks>The 'CopyFieldKey' is the key of a field in the row of the validated 'EmployField'.</remarks>
            Try
                ' Setup problems become results on the field instead of exceptions.
                If CopyFieldKey = "" Then
                    SetExceptionResult("""CopyFieldName"" not specified.")
                    Exit Sub
                End If

                CopyField = EmployField.Row.Fields.Item(CopyFieldKey)
                If CopyField Is Nothing Then
                    SetExceptionResult("Copy field """ & CopyFieldKey & """ not found.")
                    Exit Sub
                End If

                ' Without write permission nothing is subscribed and nothing is copied, and no
                ' result reports it.
                If CopyField.WritePermission Then
                    ' Source value changes trigger a copy. The copy field's IsEdited changes only
                    ' refresh the informational result.
                    AddHandler EmployField.FieldValue.ValidatedValueChanged, AddressOf OnValueChanged
                    AddHandler CopyField.FieldValue.PropertyChanged, AddressOf OnCopyFieldPropertyChanged
                    ValidateField()
                End If
            Catch exc As Exception
                SetExceptionResult("Unexpected exception: " & exc.Message)
            End Try
        End Sub

        Private Sub OnValueChanged(ByVal [field] As EmployField, ByVal sender As Object)
            ValidateField()
        End Sub

        ''' <summary>
        ''' Handle possible change of active CopyField by other validation rule.
        ''' </summary>
        Private Sub OnCopyFieldPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            '> handle stop editing of copy field: Remove CopyResult, because field not edited by validation any longer.
            If e.PropertyName = "IsEdited" Then OnCopyFieldChanged()
        End Sub

        ''' <summary>
        ''' Write copy value into 'CopyField'. If copied field is edited, the result is stored to 'copyResult'.
        ''' </summary>
        Private Sub ValidateField()
            Try
                ' OnCopyFieldChanged runs after the write, so it reads the IsEdited state that
                ' SetValue left. A Nothing copy value is passed on as is.
                CopyField.FieldValue.SetValue(GetCopyValue(), Me)
                OnCopyFieldChanged()
            Catch exc As Exception
                SetExceptionResult("Unexpected exception: " & exc.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Set or remove copy result depending on 'copyField.IsEdited'.
        ''' </summary>
        Private Sub OnCopyFieldChanged()
            Try
                '> Set copy result, if field is edited.
                If CopyField.FieldValue.IsEdited Then
                    SetCopyResult(CopyField.AccessField.Header, CopyField.FieldValue.ValidatedValueFormattedString)
                Else
                    RemoveCopyResult()
                End If
            Catch exc As Exception
                SetExceptionResult("Unexpected exception: " & exc.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Define the result to be shown any time a value is copied into the copy field.
        ''' </summary>
        ''' <param name="field">Header of field where the value has been copied to.</param>
        ''' <param name="value">Copy value.</param>
        Private Sub SetCopyResult(ByVal field As String, ByVal value As String)
            ' Only one copy result exists on the field at a time. The old one is removed before
            ' the new one is added.
            If copyResult IsNot Nothing Then EmployField.RemoveResult(copyResult)
            Dim message As String = Tools.Resources.GetString("NoundValueCopied")
            Dim replaceValues As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            replaceValues.Add("[Field]", field)
            replaceValues.Add("[Value]", value)
            Dim description As String = Tools.Resources.GetString("ExprValueWasCopiedToField", replaceValues)
            copyResult = New ValidationResult(message, description)
            EmployField.AddResult(copyResult)
        End Sub

        ''' <summary>
        ''' Remove CopyResult from EmployField.
        ''' </summary>
        Private Sub RemoveCopyResult()
            ' copyResult keeps its instance after removal, so later calls pass the same object
            ' again.
            If copyResult IsNot Nothing Then EmployField.RemoveResult(copyResult)
        End Sub

        ''' <summary>
        ''' Get the value to copy into the copy field. Return Nothing if there is no value.
        ''' </summary>
        Private Function GetCopyValue() As String
            Dim chars As List(Of Char) = New List(Of Char)()

            ' An empty or Nothing source value yields Nothing, so the copy field receives Nothing.
            If EmployField.FieldValue.ValueString = "" Then Return Nothing

            ''' <summary>
            ''' Replace string values only if 'ReplaceValues' are defined.
            ''' </summary>
            Dim stringValue As String = EmployField.FieldValue.ValueString
            ' Replacements run in collection order, each on the output of the previous one, before
            ' filtering. Example: the pair ("-", "") turns "12-34 a" into "1234 a", and
            ' OnlyNumericValues then gives "1234".
            For Each replaceValue As ValidationReplaceValue In ReplaceValues.ValidationReplaceValueCollection
                stringValue = stringValue.Replace(replaceValue.OriginalValue, replaceValue.ReplaceValue)
            Next
            ''' <summary>
            ''' Filter numeric value only if 'OnlyNumericValues' is 'True'.
            ''' </summary>
            If OnlyNumericValues Then
                For Each c As Char In stringValue
                    ' Char.IsNumber accepts any Unicode number, such as '½' or '²', not only 0-9.
                    If Char.IsNumber(c) Then chars.Add(c)
                Next
            Else
                chars.AddRange(stringValue)
            End If
            ''' <summary>
            ''' Return 'Nothing' if all chars have benn removed by filter.
            ''' </summary>
            If chars.Count = 0 Then Return Nothing
            Return New String(chars.ToArray)
        End Function

        Private _ExceptionResult As ValidationResult
        ''' <summary>
        ''' Only one exception result is kept. A new message replaces the previous one.
        ''' </summary>
        Private Sub SetExceptionResult(ByVal message As String)
            If _ExceptionResult IsNot Nothing Then EmployField.RemoveResult(_ExceptionResult)
            _ExceptionResult = New ValidationResult(EmployField.AccessField.Header, message)
            EmployField.AddResult(_ExceptionResult)
        End Sub

    End Class
End Namespace
