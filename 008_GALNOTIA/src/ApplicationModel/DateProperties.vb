' Holds the settings of a date field (optional lower and upper bounds and a flag to default to the
' system date) and validates input against them. The bound setters reject a minimum later than the
' maximum through CheckMinMax, but only after isLoaded is set by the constructor or the
' OnDeserialized hook. The instance Validate passes the inherited NotNull flag and both bounds to
' the shared overload. That overload converts the input to a DateTime, checks it, and returns a
' DataValidationResult carrying a resource message.
Imports System.Runtime.Serialization

Namespace ApplicationModel
    <DataContract()>
    Public Class DateProperties
        Inherits NullableDataProperties

        Sub New()
            MyBase.New()
            isLoaded = True
        End Sub

        <OnDeserialized()>
        Private Sub OnDeserialized(context As StreamingContext)
            ' Deserialization skips the constructor, so isLoaded stays False while members are
            ' restored, letting MinValue and MaxValue arrive in either order; the check is turned
            ' on only afterwards.
            isLoaded = True
        End Sub

        <DataMember(EmitDefaultValue:=False)>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DateProperties")>
        <System.ComponentModel.Description("Maximum value.")>
        Public Property MaxValue As Date?
            Get
                Return _MaxValue
            End Get
            Set(value As Date?)
                ' Checked against the current MinValue before storing, so a throw leaves the old
                ' value and raises no event. Unlike SystemDateIsDefaultValue, an unchanged value
                ' still raises PropertyChanged.
                CheckMinMax(_MinValue, value)
                _MaxValue = value
                RaisePropertyChanged("MaxValue")
            End Set
        End Property

        <DataMember(EmitDefaultValue:=False)>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DateProperties")>
        <System.ComponentModel.Description("Minimum value.")>
        Public Property MinValue As Date?
            Get
                Return _MinValue
            End Get
            Set(value As Date?)
                CheckMinMax(value, _MaxValue)
                _MinValue = value
                RaisePropertyChanged("MinValue")
            End Set
        End Property

        <DataMember(EmitDefaultValue:=False)>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DateProperties")>
        <System.ComponentModel.Description("Set to true to use the system date as default value.")>
        Public Property SystemDateIsDefaultValue As Boolean
            Get
                Return _SystemDateIsDefaultValue
            End Get
            Set(value As Boolean)
                If Not Me._SystemDateIsDefaultValue = value Then
                    _SystemDateIsDefaultValue = value
                    RaisePropertyChanged("SystemDateIsDefaultValue")
                End If
            End Set
        End Property

        Private Sub CheckMinMax(min As Date?, max As Date?)
            If Not isLoaded Then Exit Sub
            ' A missing bound on either side disables the check, and equal dates pass.
            If min.HasValue And max.HasValue Then
                If min > max Then
                    Throw New ApplicationException("MaxValue must be greater than MinValue.")
                End If
            End If
        End Sub


        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            Return Validate(value, MyBase.NotNull, _MinValue, _MaxValue, targetIsMandatory)
        End Function


        Public Overloads Shared Function Validate(ByRef value As Object, notNull As Boolean, minValue As DateTime?, maxValue As DateTime?,
            targetIsMandatory As Boolean
            ) As DataValidationResult

            Dim testDateTime As DateTime
            testDateTime = Nothing
            Dim rtn As New DataValidationResult

            ' Nothing and an empty string both count as null; NotNull alone does not reject them,
            ' only together with targetIsMandatory.
            If value Is Nothing OrElse value.ToString = "" Then
                If notNull AndAlso targetIsMandatory Then
                    rtn.IsValid = False
                    rtn.Message = Tools.Resources.GetString("ExprValueMustNotBeNull")
                Else
                    rtn.IsValid = True
                    rtn.Message = Tools.Resources.GetString("ExprValidNullValue")
                End If

            Else
                ' A boxed DateTime is used as is. Anything else is parsed with DateTime.TryParse
                ' under the current culture, and value is replaced with the parsed date even if a
                ' later check fails.
                If TypeOf value Is DateTime Then
                    testDateTime = CDate(value)
                ElseIf DateTime.TryParse(value.ToString, testDateTime) Then
                    'Good
                    value = testDateTime
                Else
                    rtn.IsValid = False
                    rtn.Message = Tools.Resources.GetString("ExprValueMustBeValidDate")
                    Return rtn
                End If



                ' Bounds are inclusive: a value equal to maxValue passes, while one a day later
                ' yields ExprDateMustNotBeAfter with both dates in short form, and the minimum is
                ' then not checked.
                If maxValue.HasValue Then
                    If testDateTime > maxValue Then
                        rtn.IsValid = False
                        Dim message As New Dictionary(Of String, String)
                        message.Add("[MaxDate]", maxValue.Value.ToShortDateString)
                        message.Add("[ActualDate]", testDateTime.ToShortDateString)
                        rtn.Message = Tools.Resources.GetString("ExprDateMustNotBeAfter", message)
                        Return rtn
                    End If
                End If

                If minValue.HasValue Then
                    If testDateTime < minValue Then
                        rtn.IsValid = False
                        Dim message As New Dictionary(Of String, String)
                        message.Add("[MinDate]", minValue.Value.ToShortDateString)
                        message.Add("[ActualDate]", testDateTime.ToShortDateString)
                        rtn.Message = Tools.Resources.GetString("ExprDateMustNotBeBefore", message)
                        Return rtn
                    End If
                End If

                ' Only the Second part is tested, not milliseconds. A value with Second 30 returns
                ' here with IsValid still False and value changed only if it was parsed from a
                ' string.
                If testDateTime.Second <> 0 Then
                    rtn.Message = Tools.Resources.GetString("ExprDateTimeNotAllowsSeconds")
                    Return rtn
                End If

                value = testDateTime
                rtn.IsValid = True
                rtn.Message = Tools.Resources.GetString("ExprValueIsValidDate")

            End If

            Return rtn

        End Function

        ''' <summary>
        ''' False until construction or deserialization finishes; gates CheckMinMax.
        ''' </summary>
        Private isLoaded As Boolean
        Private _MaxValue As Date?
        Private _MinValue As Date?
        Private _SystemDateIsDefaultValue As Boolean

    End Class
End Namespace
