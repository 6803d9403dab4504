Imports System.Runtime.Serialization


Namespace ApplicationModel
    ''' <summary>
    ''' Time-of-day limits. MaxValue can never exceed 23:59:59, and MinValue must not be greater
    ''' than MaxValue.
    ''' </summary>
    <DataContract()>
    Public Class TimeSpanProperties
        Inherits NullableDataProperties

        ''' <summary>
        ''' The constructor sets the defaults first and only then sets isLoaded, so the defaults are
        ''' never checked but every later property set is.
        ''' </summary>
        Sub New()
            MyBase.New()
            ' The field is assigned directly, which bypasses the setter and its check. MinValue
            ' stays TimeSpan.Zero.
            _MaxValue = New TimeSpan(23, 59, 59)
            isLoaded = True
        End Sub

        ''' <summary>
        ''' DataContractSerializer does not run the constructor, so isLoaded stays False while
        ''' stored members are assigned and those values skip CheckValue. This callback then turns
        ''' checking on for later edits.
        ''' </summary>
        <OnDeserialized()>
        Private Sub OnDeserialized(context As StreamingContext)
            isLoaded = True
        End Sub

        <DataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("TimeSpanProperties")>
        <System.ComponentModel.Description("Minimum value.")>
        Public Property MinValue As TimeSpan
            Get
                Return _MinValue
            End Get
            Set(value As TimeSpan)
                ' An equal value is ignored and raises no event. Because the check runs before the
                ' assignment, a rejected value throws and leaves the old value in place.
                If Me._MinValue <> value Then
                    ' The new minimum is checked against the current maximum. With max 23:59:59,
                    ' setting min to 12:00 passes.
                    CheckValue(value, _MaxValue)
                    _MinValue = value
                    RaisePropertyChanged("MinValue")
                End If
            End Set
        End Property

        <DataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("TimeSpanProperties")>
        <System.ComponentModel.Description("Maximum value.")>
        Public Property MaxValue As TimeSpan
            Get
                Return _MaxValue
            End Get
            Set(value As TimeSpan)
                If Me._MaxValue <> value Then
                    ' With min 08:00, setting max to 07:00 fails the ordering rule. Setting it to
                    ' 1.00:00 fails the cap.
                    CheckValue(_MinValue, value)
                    _MaxValue = value
                    RaisePropertyChanged("MaxValue")
                End If
            End Set
        End Property

        Private Sub CheckValue(min As TimeSpan, max As TimeSpan)
            ' While isLoaded is False, any pair is accepted, including min greater than max.
            If Not isLoaded Then Exit Sub
            ' The 23:59:59 cap is tested before the ordering rule, so an oversized max reports the
            ' cap first.
            If max > MaxTimeSpan Then
                Throw New ApplicationException("Maximum value must not be greater than 23:59:59.")
            ElseIf min > max Then
                Throw New ApplicationException("Maximum value must be greater or equal to Minimum value.")
            End If
        End Sub

        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            ' Both bounds always have values here, and the nullability rule comes from the base
            ' class's NotNull.
            Return Validate(value, _MinValue, _MaxValue, MyBase.NotNull, targetIsMandatory)
        End Function

        ''' <summary>
        ''' The instance overload always passes both bounds, so both are checked. Shared callers may
        ''' pass Nothing to skip one.
        ''' </summary>
        Public Overloads Shared Function Validate(ByRef value As Object, minValue As TimeSpan?, maxValue As TimeSpan?, notNull As Boolean, targetIsMandatory As Boolean) As DataValidationResult
            Dim rtn As New DataValidationResult
            ' Nothing and any value whose text is empty are both treated as missing, so only
            ' notNull combined with targetIsMandatory makes them invalid.
            If value Is Nothing OrElse value.ToString = "" Then
                If notNull AndAlso targetIsMandatory Then
                    rtn.IsValid = False
                    rtn.Message = Tools.Resources.GetString("ExprValueMustNotBeNull")

                Else
                    rtn.IsValid = True
                    rtn.Message = Tools.Resources.GetString("ExprValidNullValue")

                End If
            Else
                Dim newValue As TimeSpan
                If TypeOf value Is TimeSpan Then
                    newValue = CType(value, TimeSpan)
                Else
                    ' TryParse also accepts day forms: "1.02:00" parses to 26 hours. Such input
                    ' fails the range check rather than the parse.
                    If TimeSpan.TryParse(value.ToString, newValue) Then
                        ' Because value is passed ByRef, a parsed string is replaced by the
                        ' TimeSpan before the range checks. The messages below therefore show the
                        ' normalised text.
                        value = newValue
                    Else
                        rtn.IsValid = False
                        rtn.Message = Tools.Resources.GetString("ExprValueMustBeValidTimeSpan")
                        Return rtn
                    End If
                End If

                ' The max is checked before the min, and the first failure returns.
                If maxValue.HasValue Then
                    ' With max 23:59:59 and input "1.02:00", newValue is 26 hours, which exceeds
                    ' the max. [ActualValue] becomes "1.02:00:00".
                    If newValue > maxValue Then
                        rtn.IsValid = False
                        Dim message As New Dictionary(Of String, String)
                        message.Add("[MaxValue]", maxValue.Value.ToString())
                        message.Add("[ActualValue]", value.ToString())
                        rtn.Message = Tools.Resources.GetString("ExprMaxValueExceeded", message)
                        Return rtn
                    End If
                End If

                If minValue.HasValue Then
                    ' With min 08:00 and input "07:30", this returns ExprMinValueNotReached. Equal
                    ' values pass both checks because they are inclusive.
                    If newValue < minValue Then
                        rtn.IsValid = False
                        Dim message As New Dictionary(Of String, String)
                        message.Add("[MinValue]", minValue.Value.ToString())
                        message.Add("[ActualValue]", value.ToString())
                        rtn.Message = Tools.Resources.GetString("ExprMinValueNotReached", message)
                        Return rtn
                    End If
                End If

                ' For TimeSpan input this stores the same value again. For parsed text it repeats
                ' the assignment made earlier.
                value = newValue
                rtn.IsValid = True
                rtn.Message = Tools.Resources.GetString("ExprValueIsValidTimeSpan")

            End If
            Return rtn

        End Function

        ''' <summary>
        ''' Only CheckValue uses this cap. The shared Validate only enforces the bounds it is given.
        ''' </summary>
        Private Shared Property MaxTimeSpan As TimeSpan = New TimeSpan(23, 59, 59)

        ''' <summary>
        ''' This is False until construction or deserialization finishes, and CheckValue checks
        ''' nothing while it is False.
        ''' </summary>
        Private isLoaded As Boolean
        Private _MinValue As TimeSpan
        Private _MaxValue As TimeSpan

    End Class
End Namespace
