' Validate takes no arguments, so EmployField must be set before calling it.
Namespace ApplicationModel
    Public Interface IFieldValidation

        Property EmployField As EmployModel.EmployField

        Sub Validate()

    End Interface
End Namespace
