' Makes a field mandatory by attaching one cached ValidationResult to the field while its
' validated value is missing, and removing it once a value is present. Validate runs an immediate
' check and then subscribes to ValidatedValueChanged, so each later change repeats the same check
' through OnValueChanged. GetResult builds the result from Message, or from a resource text when
' Message is empty, replaces the [FieldName] tag with the field header, and copies NoSaving into
' the result.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<DataContract()>
Public Class MandatoryValidation
    Inherits FieldValidation

    <DataMember(EmitDefaultValue:=False),
     Browsable(True),
     Category("MandatoryValidation"),
     Description("Message showed if field value is invalid. The tag [FieldName] will be replaced with AccessField.Header.")>
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            RaisePropertyChanged("Message")
        End Set
    End Property
    Private _Message As String

    <DataMember(EmitDefaultValue:=False),
     Browsable(True),
     Category("MandatoryValidation"),
     Description("Determines if record can be saved if field value is invalid. Set this to true, to disable saving on invalid field values.")>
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

    Protected Overrides Sub Validate()
        ' The check runs before subscribing, so the field shows its current state at once rather
        ' than waiting for the first value change.
        ValidateField()
        AddHandler EmployField.FieldValue.ValidatedValueChanged, AddressOf OnValueChanged
    End Sub
    Private Sub OnValueChanged(field As EmployModel.EmployField, sender As Object)
        ValidateField()
    End Sub

    Private _Result As EmployModel.ValidationResult
    Private Function GetResult() As EmployModel.ValidationResult
        ' The result is built once and then reused, so AddResult and RemoveResult always receive
        ' the same instance. Later changes to Message, NoSaving or the header do not reach an
        ' existing result.
        If _Result Is Nothing Then
            Dim validationMessage As String
            ' Visual Basic string comparison treats Nothing as equal to "", so an unset Message
            ' also falls back to the resource text.
            If Message = "" Then
                validationMessage = Tools.Resources.GetString("ExprNamedFieldIsMandatory", "[FieldName]", EmployField.AccessField.Header)
            Else
                validationMessage = Message.Replace("[FieldName]", EmployField.AccessField.Header)
            End If
            _Result = New EmployModel.ValidationResult(EmployField.AccessField.Header, validationMessage)
            _Result.NoSaving = NoSaving
        End If
        Return _Result
    End Function

    Private Sub ValidateField()
        If EmployField.FieldValue.HasValidatedValue Then
            EmployField.RemoveResult(GetResult)
        Else
            EmployField.AddResult(GetResult)
        End If
    End Sub
End Class
End Namespace
