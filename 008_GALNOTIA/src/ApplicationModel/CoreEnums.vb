Namespace ApplicationModel
''' <summary>
''' Types of complex values
''' </summary>
Public Enum ComplexValueType
  ''' <summary>
  ''' This is the zero value, so it is the default of an unset ComplexValueType.
  ''' </summary>
  CoalescedValue
  GeneratedValue
  OptionalValue
End Enum

Public Enum StateFunctionOperator
  ''' <summary>
  ''' None is zero, the default of an unset operator.
  ''' </summary>
  None
  SUM
  MIN
  MAX
  COUNT
  AVERAGE
End Enum

End Namespace
