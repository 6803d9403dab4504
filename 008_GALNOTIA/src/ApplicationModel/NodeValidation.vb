' Abstract base for rules spanning a whole EmployRow, such as comparing two of its fields. The row
' is assigned at runtime, is not serialized, and must be set before Validate runs.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public MustInherit Class NodeValidation
        Inherits DataObject
        Implements INodeValidation

        <Browsable(False)>
        <IgnoreDataMember()>
        Public Property EmployRow As EmployRow Implements INodeValidation.EmployRow
            Get
                Return _EmployRow
            End Get
            Set(value As EmployRow)
                _EmployRow = value
            End Set
        End Property
        Private _EmployRow As EmployRow

        Protected MustOverride Sub Validate() Implements INodeValidation.Validate

    End Class
End Namespace
