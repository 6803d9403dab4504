' Pluggable test deciding whether an EmployRow and EmployField meet a ConditionParameterField.
Imports GALNOTIA.EmployModel

Namespace ApplicationModel

    Public Interface ICustomCondition

        Function MeetsCondition(conditionParameterField As ConditionParameterField, employRow As EmployRow, employField As EmployField) As Boolean

    End Interface
End Namespace
