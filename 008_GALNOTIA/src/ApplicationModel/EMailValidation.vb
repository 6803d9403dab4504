' Specialises the regular expression rule for e-mail addresses by fixing the pattern and
' case-insensitivity through overridden properties. Only the failure message differs, and the
' inherited ValidateField and IsValid do the checking.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public Class EMailValidation
        Inherits RegularExpressionValidation

        ''' <summary>
        ''' The setter discards values and the property is excluded from serialization, so a
        ''' configured pattern never replaces this one.
        ''' </summary>
        <IgnoreDataMember()>
        <Browsable(False)>
        Public Overrides Property RegularExpression As String
            Get
                Return "^(?(" & """" & ")(" & """" & ".+?(?<!\\)" & """" & "@)|(([0-9a-z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-z][-0-9a-z]*[0-9a-z]*\.)+[a-z0-9][\-a-z0-9]{0,22}[a-z0-9]))" & "$"
            End Get
            Set(value As String)
                '> do nothing
            End Set
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public Overrides Property IgnoreCase As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
                '> do nothing
            End Set
        End Property

        Private _InvalidResult As ValidationResult
        ''' <summary>
        ''' Same caching as the base class, but it falls back to an e-mail-specific resource text;
        ''' the base's cache field is private, so this class keeps its own.
        ''' </summary>
        Protected Overrides Function GetInvalidResult() As ValidationResult
            If _InvalidResult Is Nothing Then
                Dim resultMessage As String
                If Message = "" Then
                    resultMessage = Tools.Resources.GetString("ExprFieldMustContainValidEMail", "[FieldName]", EmployField.AccessField.Header)
                Else
                    resultMessage = Message.Replace("[FieldName]", EmployField.AccessField.Header)
                End If
                _InvalidResult = New ValidationResult(EmployField.AccessField.Header, resultMessage) With {.NoSaving = Me.NoSaving}
            End If
            Return _InvalidResult
        End Function

    End Class
End Namespace
