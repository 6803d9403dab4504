' Holds the settings of a decimal field (number of decimals, lower and upper bound) and validates
' input against them. The bounds are kept twice: as Decimal members that are serialized, and as
' strings shown for editing under the names MinValue and MaxValue. Setting a string parses it and
' goes through the Decimal setter, and OnDeserialized rebuilds the strings from the restored
' numbers. The setters of Decimals, MinValue and MaxValue each run CheckValue on the combination
' they would produce, once isLoaded is set. Size derives a width from the bounds and Decimals, and
' the shared Validate converts and checks a single value.
Imports System.Runtime.Serialization

Namespace ApplicationModel
    <DataContract()>
    Public Class DecimalProperties
        Inherits NullableDataProperties

        Sub New()
            MyBase.New()
            ' These defaults are applied while isLoaded is still False, so they bypass CheckValue.
            ' MinValueString "0" matches the initial MinValue, which stays unchanged, while both
            ' strings get their first values.
            Me.Decimals = 2
            MinValueString = "0"
            MaxValueString = "999999999"
            isLoaded = True
        End Sub

        <OnDeserialized()>
        Private Sub OnDeserialized(context As StreamingContext)
            isLoaded = True
            ' The strings are not serialized, so they are rebuilt from the restored numbers.
            ' Feeding them through the setters parses them back into MinValue and MaxValue, which
            ' return early when the number is unchanged.
            MinValueString = _MinValue.ToString(M4App.CurrentCulture)
            MaxValueString = _MaxValue.ToString(M4App.CurrentCulture)
        End Sub

        <DataMember()>
        <System.ComponentModel.Category("DecimalProperties")>
        <System.ComponentModel.Description("Maximum number of Decimals. This value is used for DB creation. It can be larger than the size needed for MinValue and MaxValue but not smaller.")>
        Public Property Decimals As Integer
            Get
                Return _Decimals
            End Get
            Set(value As Integer)
                ' Changing Decimals rechecks both bounds, so it cannot drop below the decimal
                ' places already used by MinValue or MaxValue; a change is also announced for
                ' DataProperties.
                If Me._Decimals = value Then Exit Property
                CheckValue(_MinValue, _MaxValue, value)
                _Decimals = value
                RaisePropertyChanged("Decimals")
                RaisePropertyChanged("DataProperties")
            End Set
        End Property

        <DataMember()>
        <System.ComponentModel.Browsable(False)>
        Public Property MinValue As Decimal
            Get
                Return _MinValue
            End Get
            Set(value As Decimal)
                If _MinValue = value Then Exit Property
                ' The candidate minimum is checked with the current maximum and Decimals before it
                ' is stored; on a throw nothing changes.
                CheckValue(value, _MaxValue, _Decimals)
                _MinValue = value
                RaisePropertyChanged("MinValue")
                RaisePropertyChanged("DataProperties")
            End Set
        End Property

        <DataMember()>
        <System.ComponentModel.Browsable(False)>
        Public Property MaxValue As Decimal
            Get
                Return _MaxValue
            End Get
            Set(value As Decimal)
                If value = _MaxValue Then Exit Property
                CheckValue(_MinValue, value, _Decimals)
                _MaxValue = value
                RaisePropertyChanged("MaxValue")
                RaisePropertyChanged("DataProperties")
            End Set
        End Property

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("MinValue")>
        <System.ComponentModel.Category("DecimalProperties")>
        <System.ComponentModel.Description("Minimum value.")>
        Public Property MinValueString As String
            Get
                Return _MinValueString
            End Get
            Set(value As String)
                Dim newMin As Decimal
                ' A value that does not parse throws here. One that parses but fails CheckValue
                ' throws from MinValue, so the string is stored only after the number was accepted
                ' and the two stay in step.
                If Decimal.TryParse(value, newMin) Then
                    MinValue = newMin
                Else
                    Throw New ApplicationException("Value must be a valid decimal.")
                End If
                Me._MinValueString = value
                RaisePropertyChanged("MinValueString")
            End Set
        End Property

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("MaxValue")>
        <System.ComponentModel.Category("DecimalProperties")>
        <System.ComponentModel.Description("Maximum value.")>
        Public Property MaxValueString As String
            Get
                Return _MaxValueString
            End Get
            Set(value As String)
                Dim newMax As Decimal
                If Decimal.TryParse(value, newMax) Then
                    MaxValue = newMax
                Else
                    Throw New ApplicationException("Value must be a valid decimal.")
                End If
                Me._MaxValueString = value
                RaisePropertyChanged("MaxValueString")
            End Set
        End Property

        Public Overrides ReadOnly Property Size As Integer
            Get
                'Needed integer digits:
                Dim intFromMax As Integer = Tools.DecimalFunctions.NumberOfInteger(MaxValue)
                ' Width is the integer digits of whichever bound needs more, plus Decimals. If
                ' NumberOfInteger gave 9 for the max and 1 for the min, with Decimals 2 Size would
                ' be 11.
                Dim intFromMin As Integer = Tools.DecimalFunctions.NumberOfInteger(MinValue)
                'Max number of decimals:
                If intFromMax > intFromMin Then
                    'Max value prior:
                    Return intFromMax + Decimals
                Else
                    Return intFromMin + Decimals
                End If
            End Get
        End Property

        Private Sub CheckValue(min As Decimal, max As Decimal, decimals As Integer)
            ' Skipped before isLoaded. After that, min equal to max is allowed, and each bound may
            ' use at most decimals places as counted by NumberOfDecimals.
            If Not isLoaded Then Exit Sub
            If min > max Then Throw New ApplicationException("Maximum value must be greater or equal to minimum value.")
            If Tools.DecimalFunctions.NumberOfDecimals(min) > decimals Then
                Throw New ApplicationException("Minimum value exceeds number of decimals.")
            End If
            If Tools.DecimalFunctions.NumberOfDecimals(max) > decimals Then
                Throw New ApplicationException("Maximum value exceeds number of decimals.")
            End If
        End Sub

        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            Return Validate(value, _MinValue, _MaxValue, _Decimals, MyBase.NotNull, targetIsMandatory)
        End Function

        Public Overloads Shared Function Validate(ByRef value As Object, minValue As Decimal, maxValue As Decimal, decimals As Integer, notNull As Boolean,
                                        targetIsMandatory As Boolean) As DataValidationResult

            Dim rtn As New DataValidationResult
            ' Nothing and an empty string count as null; they fail only when both notNull and
            ' targetIsMandatory are true.
            If value Is Nothing OrElse value.ToString = "" Then
                If notNull AndAlso targetIsMandatory Then
                    rtn.IsValid = False
                    rtn.Message = Tools.Resources.GetString("ExprValueMustNotBeNull")

                Else
                    rtn.IsValid = True
                    rtn.Message = Tools.Resources.GetString("ExprValidNullValue")

                End If
            Else
                Dim newValue As Decimal
                ' A boxed Decimal is used directly. Other values, including other numeric types,
                ' go through ToString and Decimal.TryParse under the current culture, so an
                ' Integer 5 becomes 5D and replaces value even if a later check fails.
                If TypeOf value Is Decimal Then
                    newValue = CDec(value)
                Else
                    If Decimal.TryParse(value.ToString, newValue) Then
                        value = newValue
                    Else
                        rtn.IsValid = False
                        rtn.Message = Tools.Resources.GetString("ExprValueMustBeValidDecimal")
                        Return rtn
                    End If
                End If
                'Test num decimals:
                If Tools.DecimalFunctions.NumberOfDecimals(newValue) > decimals Then
                    ' Decimal places are checked before the bounds, so with decimals 2 a value
                    ' with three places fails here even when it lies between minValue and
                    ' maxValue.
                    rtn.IsValid = False
                    Dim message As New Dictionary(Of String, String)
                    message.Add("[MaxDecimals]", decimals.ToString(M4App.CurrentCulture))
                    message.Add("[ActualDecimals]", Tools.DecimalFunctions.NumberOfDecimals(newValue).ToString(M4App.CurrentCulture))
                    rtn.Message = Tools.Resources.GetString("ExprMaxDecimalsExceeded", message)

                ElseIf newValue > maxValue Then
                    ' Bounds are inclusive; ActualValue shows value, which by now holds the parsed
                    ' Decimal when the input was a string.
                    rtn.IsValid = False
                    Dim message As New Dictionary(Of String, String)
                    message.Add("[MaxValue]", maxValue.ToString(M4App.CurrentCulture))
                    message.Add("[ActualValue]", value.ToString())
                    rtn.Message = Tools.Resources.GetString("ExprMaxValueExceeded", message)

                ElseIf newValue < minValue Then
                    rtn.IsValid = False
                    Dim message As New Dictionary(Of String, String)
                    message.Add("[MinValue]", minValue.ToString(M4App.CurrentCulture))
                    message.Add("[ActualValue]", value.ToString())
                    rtn.Message = Tools.Resources.GetString("ExprMinValueNotReached", message)
                Else
                    value = newValue
                    rtn.IsValid = True
                    rtn.Message = Tools.Resources.GetString("ExprValueIsValidDecimal")

                End If
            End If
            Return rtn
        End Function

        ''' <summary>
        ''' False until construction or deserialization finishes; CheckValue does nothing before
        ''' then.
        ''' </summary>
        Private isLoaded As Boolean
        Private _Decimals As Integer
        Private _MinValue As Decimal
        Private _MaxValue As Decimal
        Private _MinValueString As String
        Private _MaxValueString As String
    End Class
End Namespace
