' Abstract base for rules attached to a single EmployField. That field is assigned at runtime and
' not serialized, and the derived rules read it in Validate, so it must be set before Validate is
' called.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public MustInherit Class FieldValidation
        Inherits AppModelItem
        Implements IFieldValidation

        <Browsable(False)>
        <IgnoreDataMember()>
        Public Property EmployField As EmployField Implements IFieldValidation.EmployField
            Get
                Return _EmployField
            End Get
            Set(value As EmployField)
                _EmployField = value
            End Set
        End Property
        Private _EmployField As EmployField

        Protected MustOverride Sub Validate() Implements IFieldValidation.Validate

    End Class
End Namespace
