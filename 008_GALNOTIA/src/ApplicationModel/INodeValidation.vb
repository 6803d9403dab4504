' Validate takes no arguments, so EmployRow must be set before calling it.
Namespace ApplicationModel
    Public Interface INodeValidation

        Property EmployRow As EmployModel.EmployRow

        Sub Validate()

    End Interface
End Namespace
