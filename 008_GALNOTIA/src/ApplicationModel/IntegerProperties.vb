' Holds the settings of an integer field (lower and upper bound) and validates input against them.
' The bound setters reject a minimum above the maximum through CheckValue once isLoaded is set by
' the constructor or OnDeserialized, so deserialization can restore the bounds in either order.
' Size is the digit count of the wider bound. The instance Validate hands the inherited NotNull
' flag and the bounds to the shared overload, which converts the input to Long and checks it.
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public Class IntegerProperties
        Inherits NullableDataProperties

        Sub New()
            MyBase.New()
            ' Runs before isLoaded, so the check is skipped. The upper bound starts at
            ' Integer.MaxValue although the property is Long, and MinValue stays 0.
            MaxValue = Integer.MaxValue
            isLoaded = True
        End Sub

        <OnDeserialized()>
        Private Sub OnDeserialized(context As StreamingContext)
            isLoaded = True
        End Sub

        <DataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("IntegerProperties")>
        <System.ComponentModel.Description("Minimum value.")>
        Public Property MinValue As Long
            Get
                Return _MinValue
            End Get
            Set(value As Long)
                ' An unchanged value returns early with no check and no events; otherwise the new
                ' pair is checked before storing.
                If _MinValue = value Then Exit Property
                CheckValue(value, _MaxValue)
                _MinValue = value
                RaisePropertyChanged("MinValue")
                RaisePropertyChanged("DataProperties")
            End Set
        End Property

        <DataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("IntegerProperties")>
        <System.ComponentModel.Description("Maximum value.")>
        Public Property MaxValue As Long
            Get
                Return _MaxValue
            End Get
            Set(value As Long)
                If _MaxValue = value Then Exit Property
                CheckValue(_MinValue, value)
                _MaxValue = value
                RaisePropertyChanged("MaxValue")
                RaisePropertyChanged("DataProperties")
            End Set
        End Property

        Public Overrides ReadOnly Property Size As Integer
            Get
                Dim numDigitsMax As Integer = Tools.IntegerFunctions.NumberOfDigits(MaxValue)
                Dim numDigitsMin As Integer = Tools.IntegerFunctions.NumberOfDigits(MinValue)

                ' The larger digit count wins, as counted by NumberOfDigits for each bound.
                If numDigitsMax > numDigitsMin Then
                    Return numDigitsMax
                Else
                    Return numDigitsMin
                End If
            End Get
        End Property

        Private Sub CheckValue(min As Long, max As Long)

            ' Skipped before isLoaded; afterwards equal bounds pass and only a min above max
            ' throws.
            If Not isLoaded Then Exit Sub
            If min > max Then Throw New ApplicationException("Maximum value must be greater or equal to minimum value.")

        End Sub


        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            Return Validate(value, _MinValue, _MaxValue, MyBase.NotNull, targetIsMandatory)
        End Function

        Public Overloads Shared Function Validate(ByRef value As Object, minValue As Long, maxValue As Long, notNull As Boolean, targetIsMandatory As Boolean) As DataValidationResult
            Dim rtn As New DataValidationResult
            ' Empty input is valid unless the field is NotNull and the target is mandatory.
            If value Is Nothing OrElse value.ToString = "" Then
                If notNull AndAlso targetIsMandatory Then
                    rtn.IsValid = False
                    rtn.Message = Tools.Resources.GetString("ExprValueMustNotBeNull")

                Else
                    rtn.IsValid = True
                    rtn.Message = Tools.Resources.GetString("ExprValidNullValue")

                End If
            Else
                Dim newValue As Long
                ' Only a boxed Long is taken directly. An Integer 5 is not a Long, so it is parsed
                ' from "5" and value is replaced with 5L, even if the range check then fails.
                If TypeOf value Is Long Then
                    newValue = CLng(value)
                Else
                    If Long.TryParse(value.ToString, newValue) Then
                        value = newValue
                    Else
                        rtn.IsValid = False
                        rtn.Message = Tools.Resources.GetString("ExprValueMustBeValidInteger")
                        Return rtn
                    End If
                End If

                ' The upper bound applies only when maxValue is positive. With maxValue 0, any
                ' value at or above minValue passes; with the default Integer.MaxValue, a value of
                ' 3000000000 fails.
                If maxValue > 0 AndAlso newValue > maxValue Then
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
                    rtn.Message = Tools.Resources.GetString("ExprValueIsValidInteger")

                End If
            End If
            Return rtn
        End Function

        ''' <summary>
        ''' Set once construction or deserialization is done; CheckValue ignores bound changes
        ''' before that.
        ''' </summary>
        Private isLoaded As Boolean
        Private _MinValue As Long
        Private _MaxValue As Long


    End Class
End Namespace
