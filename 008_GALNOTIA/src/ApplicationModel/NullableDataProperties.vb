' Base class for data properties that may allow null: it persists a NotNull flag, derives
' IsNullable from it, and supplies a validation overload that passes NotNull on, so derived
' Validate methods need not.
Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace ApplicationModel
<DataContract()>
Public MustInherit Class NullableDataProperties
    Inherits DataProperties

    Private _NotNull As Boolean
    <DataMember()>
    <Browsable(True), Category("NullableDataProperties")>
    <Description("Set to true if value must not be null.")>
    Public Property NotNull As Boolean
        Get
            Return _NotNull
        End Get
        Set(value As Boolean)
            ' Only a real change raises notifications; IsNullable is raised too because it is
            ' computed from NotNull.
            If _NotNull <> value Then
                _NotNull = value
                RaisePropertyChanged("NotNull")
                RaisePropertyChanged("IsNullable")
                RaisePropertyChanged("DataProperties")
            End If
        End Set
    End Property
    <IgnoreDataMember()>
    <Browsable(False)>
    Public Overrides ReadOnly Property IsNullable As Boolean
        Get
            Return Not NotNull
        End Get
    End Property

    Protected Overloads Function BasicValidation(ByRef value As Object, T As Type, targetIsMandatory As Boolean) As DataValidationResult
        Return BasicValidation(value, T, NotNull, targetIsMandatory)
    End Function

End Class
End Namespace
