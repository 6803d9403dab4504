Namespace ApplicationModel
    Public Interface IFieldValidation

        ''' <summary>
        ''' Settable, so the caller assigns the field before validating.
        ''' </summary>
        Property EmployField As EmployModel.EmployField

    End Interface
End Namespace
