' Checks that one field of an EmployRow holds a smaller value than a second field of the same row,
' or an equal one when AllowEqual is set, and marks both fields when the check fails. Validate
' finds the two fields by key and checks that their value types match. It then runs one check and
' subscribes to each field's ValidatedValueChanged event, so every later change re-runs
' ValidateFields. ValidateFields removes or adds one ValidationResult per field. Those results are
' built on first use and kept, so the same instances are added and removed each time.
Imports System.ComponentModel
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    ''' <summary>
    ''' It works on the row held by NodeValidation because it reads two fields of that row.
    ''' </summary>
    Public Class CompareFieldsValidation
        Inherits NodeValidation

        ''' <summary>
        ''' Set in Validate from Field1Key and Field2Key; ValidateFields and GetResult dereference
        ''' them, so Validate must run first.
        ''' </summary>
        Private field1 As EmployField
        Private field2 As EmployField

#Region "Serialization"

        ''' <summary>
        ''' Custom text for field 1's result; GetResult replaces both [Field1Name] and [Field2Name]
        ''' in it, and an empty value falls back to a resource text.
        ''' </summary>
        <Browsable(True)>
        <Category("BothOrNoneIsNullValidation")>
        <Description("Message showed for field 1 if validation failed. The tag [Field1Name] will be replaced with Fields[Field1Key].Header.")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property MessageField1 As String
            Get
                Return _MessageField1
            End Get
            Set(value As String)
                _MessageField1 = value
                RaisePropertyChanged("MessageField1")
            End Set
        End Property
        Private _MessageField1 As String

        <Browsable(True)>
        <Category("BothOrNoneIsNullValidation")>
        <Description("Message showed for field 2 if validation failed. The tag [Field2Name] will be replaced with Fields[Field2Key].Header.")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property MessageField2 As String
            Get
                Return _MessageField2
            End Get
            Set(value As String)
                _MessageField2 = value
                RaisePropertyChanged("MessageField2")
            End Set
        End Property
        Private _MessageField2 As String

        <Browsable(True)>
        <Category("CompareFieldsValidation")>
        <Description("AccessKey for field 1. The value of this field must be 'smaller' (or equal if AllowEqual is checked).")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property Field1Key As String
            Get
                Return _Field1Key
            End Get
            Set(value As String)
                _Field1Key = value
                RaisePropertyChanged("Field1Key")
            End Set
        End Property
        Private _Field1Key As String

        <Browsable(True)>
        <Category("CompareFieldsValidation")>
        <Description("AccessKey for field 2. The value of this field must be 'greater' (or equal if AllowEqual is checked).")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property Field2Key As String
            Get
                Return _Field2Key
            End Get
            Set(value As String)
                _Field2Key = value
                RaisePropertyChanged("Field2Key")
            End Set
        End Property
        Private _Field2Key As String

        ''' <summary>
        ''' Only consulted after the strict less-than test fails; when True, equal values also clear
        ''' the results.
        ''' </summary>
        <Browsable(True)>
        <Category("CompareFieldsValidation")>
        <Description("Determines if equal field values are valid.")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property AllowEqual As Boolean
            Get
                Return _AllowEqual
            End Get
            Set(value As Boolean)
                _AllowEqual = value
                RaisePropertyChanged("AllowEqual")
            End Set
        End Property
        Private _AllowEqual As Boolean

        <Browsable(True)>
        <Category("CompareFieldsValidation")>
        <Description("Determines if record can be saved if field value is invalid. Set this to true, to disable saving on invalid field values.")>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        Public Property NoSaving As Boolean
            Get
                Return _NoSaving
            End Get
            Set(value As Boolean)
                _NoSaving = value
                RaisePropertyChanged("NoSaving")
            End Set
        End Property
        Private _NoSaving As Boolean

#End Region

        ''' <summary>
        ''' Configuration problems throw an exception to the caller instead of becoming a field
        ''' result: an empty key, a missing field or mismatched value types.
        ''' </summary>
        Protected Overrides Sub Validate()
            If Field1Key = "" Then Throw New Exception("CompareFieldsValidation.Validate: Field1Key is not defined.")
            If Field2Key = "" Then Throw New Exception("CompareFieldsValidation.Validate: Field2Key is not defined.")
            field1 = EmployRow.Fields.Item(Field1Key)
            If field1 Is Nothing Then Throw New Exception("CompareFieldsValidation.Validate: Field with key 'Field1Key' has not been found.")
            field2 = EmployRow.Fields.Item(Field2Key)
            If field2 Is Nothing Then Throw New Exception("CompareFieldsValidation.Validate: Field with key 'Field2Key' has not been found.")

            ' ValidateFields switches on field 1's DataType alone, so field 2's value must have
            ' the same type for the same conversion to apply to it.
            If field1.AccessField.DataField.ValueDataType <> field2.AccessField.DataField.ValueDataType Then
                Throw New Exception("CompareFieldsValidation.Validate: Different data types of field 1 and field 2." &
                                    vbNewLine & "Field 1 DataType: " & field1.AccessField.DataField.DataType.ToString &
                                    vbNewLine & "Field 2 DataType: " & field2.AccessField.DataField.DataType.ToString)
            End If

            ' Checks the current values before subscribing, so existing data is judged at once
            ' rather than on the first edit.
            ValidateFields()
            ' Both fields share one handler, because changing either bound can make the pair valid
            ' or invalid.
            AddHandler field1.FieldValue.ValidatedValueChanged, AddressOf OnValueChanged
            AddHandler field2.FieldValue.ValidatedValueChanged, AddressOf OnValueChanged
        End Sub

        Private Sub OnValueChanged(ByVal field As EmployField, ByVal sender As Object)
            ValidateFields()
        End Sub

        ''' <summary>
        ''' Cached result for field 1, built on first request so that AddResults and RemoveResults
        ''' pass the same instance; its text is fixed at that point and later edits to MessageField1
        ''' or the headers do not change it.
        ''' </summary>
        Private _InvalidResultField1 As ValidationResult
        Private Function GetResultField1() As ValidationResult
            If _InvalidResultField1 Is Nothing Then _InvalidResultField1 = GetResult("Field1")
            Return _InvalidResultField1
        End Function
        Private _InvalidResultField2 As ValidationResult
        Private Function GetResultField2() As ValidationResult
            If _InvalidResultField2 Is Nothing Then _InvalidResultField2 = GetResult("Field2")
            Return _InvalidResultField2
        End Function
        ''' <summary>
        ''' Builds the result for "Field1"; any other argument is treated as field 2. With no custom
        ''' message, one of four resource texts is chosen by value type and field, and both headers
        ''' are passed as replacement tags.
        ''' </summary>
        Private Function GetResult(ByVal field As String) As ValidationResult
            Dim message As String
            Dim invalidMessage As String
            If field = "Field1" Then
                invalidMessage = MessageField1
            Else
                invalidMessage = MessageField2
            End If
            If invalidMessage = "" Then
                Dim replaceValues As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                replaceValues.Add("[Field1Name]", field1.AccessField.Header)
                replaceValues.Add("[Field2Name]", field2.AccessField.Header)
                ' The date wording is chosen from field 1's ValueDataType; Validate has already
                ' made sure field 2's is the same.
                If field1.AccessField.DataField.ValueDataType = ValueDataType.DateData Then
                    If field = "Field1" Then
                        message = Tools.Resources.GetString("ExprField1DateMustBeBeforeField2Date", replaceValues)
                    Else
                        message = Tools.Resources.GetString("ExprField2DateMustBeAfterField1Date", replaceValues)
                    End If
                Else
                    If field = "Field1" Then
                        message = Tools.Resources.GetString("ExprField1ValueMustBeSmallerField2Value", replaceValues)
                    Else
                        message = Tools.Resources.GetString("ExprField2ValueMustBeGreaterField1Value", replaceValues)
                    End If
                End If
            Else
                ' Example: MessageField2 "[Field2Name] must be after [Field1Name]" with headers
                ' Start and End gives "End must be after Start".
                message = invalidMessage.Replace("[Field1Name]", field1.AccessField.Header)
                message = message.Replace("[Field2Name]", field2.AccessField.Header)
            End If
            ' Uses the row header as the first ValidationResult argument for both fields and
            ' carries this rule's NoSaving setting.
            Return New ValidationResult(EmployRow.Header, message) With {.NoSaving = Me.NoSaving}
        End Function

        Private Sub ValidateFields()
            ' If either side has no validated value there is nothing to compare, so any earlier
            ' results are withdrawn.
            If Not field1.FieldValue.HasValidatedValue OrElse Not field2.FieldValue.HasValidatedValue Then
                RemoveResults()
                Return
            End If

            ' Each case returns early after RemoveResults when the pair is valid; only a failed
            ' comparison falls through to AddResults. Example, DecimalData 5 and 5: the strict
            ' test fails, so with AllowEqual False both fields get results, and with True they are
            ' cleared.
            Select Case field1.AccessField.DataField.DataType
                Case DataType.DateTimeData, DataType.DateData
                    If CDate(field1.FieldValue.ValidatedValue) < CDate(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    ElseIf AllowEqual AndAlso CDate(field1.FieldValue.ValidatedValue) = CDate(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    End If
                Case DataType.IntegerData
                    ' Both values are converted to Int64, so different boxed integer types compare
                    ' as numbers.
                    If Convert.ToInt64(field1.FieldValue.ValidatedValue) < Convert.ToInt64(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    ElseIf AllowEqual AndAlso Convert.ToInt64(field1.FieldValue.ValidatedValue) = Convert.ToInt64(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    End If
                Case DataType.DecimalData
                    If CDec(field1.FieldValue.ValidatedValue) < CDec(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    ElseIf AllowEqual AndAlso CDec(field1.FieldValue.ValidatedValue) = CDec(field2.FieldValue.ValidatedValue) Then
                        RemoveResults()
                        Return
                    End If
                Case DataType.StringData
                    ' Strings compare character by character, so "10" counts as smaller than "9".
                    If field1.FieldValue.ValidatedValueString < field2.FieldValue.ValidatedValueString Then
                        RemoveResults()
                        Return
                    ElseIf AllowEqual AndAlso field1.FieldValue.ValidatedValueString = field2.FieldValue.ValidatedValueString Then
                        RemoveResults()
                        Return
                    End If
                Case DataType.TimeData
                    ' Ordering parses the validated strings with TimeSpan.Parse; the equality test
                    ' casts ValidatedValue to TimeSpan.
                    If TimeSpan.Parse(field1.FieldValue.ValidatedValueString) < TimeSpan.Parse(field2.FieldValue.ValidatedValueString) Then
                        RemoveResults()
                        Return
                    ElseIf AllowEqual AndAlso CType(field1.FieldValue.ValidatedValue, TimeSpan) = CType(field2.FieldValue.ValidatedValue, TimeSpan) Then
                        RemoveResults()
                        Return
                    End If
                ' Any other data type cannot be ordered here and throws whenever both values are
                ' present.
                Case Else
                    Throw New Exception("CompareFieldsValidation.Validate: Invalid data type for comparing." &
                                        vbNewLine & "DataType: " & field1.AccessField.DataField.DataType.ToString)
            End Select

            ' Reached only when no case returned, meaning field 1 is not before field 2.
            AddResults()
        End Sub

        Private Sub AddResults()
            field1.AddResult(GetResultField1())
            field2.AddResult(GetResultField2())
        End Sub
        ''' <summary>
        ''' Removes the cached instances; they may be created here first even if they were never
        ''' added.
        ''' </summary>
        Private Sub RemoveResults()
            field1.RemoveResult(GetResultField1())
            field2.RemoveResult(GetResultField2())
        End Sub

    End Class
End Namespace
