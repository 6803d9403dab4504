' Validates one field's text against a configurable regular expression and can require a value.
' Validate runs ValidateField once and then re-runs it on each ValidatedValueChanged of the field.
' ValidateField leaves at most one of two cached results on the field. It keeps the must-have
' result when a required value is missing, or the invalid result when a present value does not
' match.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public Class RegularExpressionValidation
        Inherits FieldValidation

#Region "Serializations"

        ''' <summary>
        ''' Used by both the invalid and the must-have result; when empty, each falls back to its
        ''' own resource text.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("RegularExpressionValidation")>
        <Description("Message showed if field value is invalid. The tag [FieldName] will be replaced with AccessField.Header.")>
        Public Property Message As String
            Get
                Return _Message
            End Get
            Set(ByVal value As String)
                _Message = value
                RaisePropertyChanged("Message")
            End Set
        End Property
        Private _Message As String

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("RegularExpressionValidation")>
        <Description("Determines if record can be saved if field value is invalid. Set this to true, to disable saving on invalid field values.")>
        Public Property NoSaving As Boolean
            Get
                Return _NoSaving
            End Get
            Set(ByVal value As Boolean)
                _NoSaving = value
                RaisePropertyChanged("NoSaving")
            End Set
        End Property
        Private _NoSaving As Boolean

        ''' <summary>
        ''' When False, a missing value clears both results.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("RegularExpressionValidation")>
        <Description("Determines if nothing is an invalid field value.")>
        Public Property MustHaveValue As Boolean
            Get
                Return _MustHaveValue
            End Get
            Set(ByVal value As Boolean)
                _MustHaveValue = value
                RaisePropertyChanged("MustHaveValue")
            End Set
        End Property
        Private _MustHaveValue As Boolean

        ''' <summary>
        ''' Overridable so subclasses can supply a fixed pattern; it is read only when IsValid first
        ''' builds the Regex.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("RegularExpressionValidation")>
        <Description("Regular Expression used for validation.")>
        Public Overridable Property RegularExpression As String
            Get
                Return _RegularExpression
            End Get
            Set(ByVal value As String)
                _RegularExpression = value
                RaisePropertyChanged("RegularExpression")
            End Set
        End Property
        Private _RegularExpression As String

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("RegularExpressionValidation")>
        <Description("Determines if case of field value is ignored on regular expression validation.")>
        Public Overridable Property IgnoreCase As Boolean
            Get
                Return _IgnoreCase
            End Get
            Set(ByVal value As Boolean)
                _IgnoreCase = value
                RaisePropertyChanged("IgnoreCase")
            End Set
        End Property
        Private _IgnoreCase As Boolean

#End Region

        ''' <summary>
        ''' Checks the current value before subscribing, so already loaded data gets a result at
        ''' once.
        ''' </summary>
        Protected Overrides Sub Validate()
            ValidateField()
            AddHandler EmployField.FieldValue.ValidatedValueChanged, AddressOf OnValueChanged
        End Sub

        Private Sub OnValueChanged(ByVal field As EmployField, ByVal sender As Object)
            ValidateField()
        End Sub

        Private _InvalidResult As ValidationResult
        ''' <summary>
        ''' Built once and reused so that RemoveResult receives the same instance AddResult got; the
        ''' message and header are fixed at first use. Overridable so subclasses can change the
        ''' fallback text.
        ''' </summary>
        Protected Overridable Function GetInvalidResult() As ValidationResult
            If _InvalidResult Is Nothing Then
                Dim resultMessage As String
                If Me.Message = "" Then
                    resultMessage = Tools.Resources.GetString("ExprFieldValueIsInvalid", "[FieldName]", EmployField.AccessField.Header)
                Else
                    resultMessage = Me.Message.Replace("[FieldName]", EmployField.AccessField.Header)
                End If
                _InvalidResult = New ValidationResult(EmployField.AccessField.Header, resultMessage) With {.NoSaving = Me.NoSaving}
            End If
            Return _InvalidResult
        End Function

        Private _MustHaveValueFailedResult As ValidationResult
        ''' <summary>
        ''' Example: with Message empty and header City, the text comes from resource
        ''' ExprNamedFieldIsMandatory with [FieldName] replaced by City.
        ''' </summary>
        Private Function GetMustHaveValueResult() As ValidationResult
            If _MustHaveValueFailedResult Is Nothing Then
                Dim resultMessage As String
                If Me.Message = "" Then
                    resultMessage = Tools.Resources.GetString("ExprNamedFieldIsMandatory", "[FieldName]", EmployField.AccessField.Header)
                Else
                    resultMessage = Me.Message.Replace("[FieldName]", EmployField.AccessField.Header)
                End If
                _MustHaveValueFailedResult = New ValidationResult(EmployField.AccessField.Header, resultMessage) With {.NoSaving = Me.NoSaving}
            End If
            Return _MustHaveValueFailedResult
        End Function

        Private Sub ValidateField()
            ' HasValidatedValue picks the branch, but the pattern is run on ValueString, not on
            ' the validated value.
            If EmployField.FieldValue.HasValidatedValue Then
                EmployField.RemoveResult(GetMustHaveValueResult)
                If IsValid(EmployField.FieldValue.ValueString) Then
                    EmployField.RemoveResult(GetInvalidResult)
                Else
                    EmployField.AddResult(GetInvalidResult)
                End If
            Else
                ' With no value the pattern is not applied, so an empty field is invalid only when
                ' MustHaveValue is set.
                EmployField.RemoveResult(GetInvalidResult)
                If Me.MustHaveValue Then
                    EmployField.AddResult(GetMustHaveValueResult)
                Else
                    EmployField.RemoveResult(GetMustHaveValueResult)
                End If
            End If
        End Sub

        Private validationRegex As Regex
        ''' <summary>
        ''' The Regex is created on the first call from the pattern and IgnoreCase in effect then,
        ''' and reused afterwards; later changes to either property do not affect it.
        ''' </summary>
        Private Function IsValid(ByVal value As String) As Boolean
            If validationRegex Is Nothing Then
                If IgnoreCase Then
                    validationRegex = New Regex(RegularExpression, RegexOptions.IgnoreCase)
                Else
                    validationRegex = New Regex(RegularExpression)
                End If
            End If
            ' IsMatch succeeds on a match anywhere in the value, so a pattern meant for the whole
            ' value needs ^ and $ anchors.
            Return validationRegex.IsMatch(value)
        End Function

    End Class
End Namespace
