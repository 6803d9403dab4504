' Describes the length limits of a string data field and validates values against them. The
' MinLength and MaxLength setters check the proposed pair through CheckLength before storing it.
' MaxLength is also capped by MaxStringSize, which the DataField constructor copies from the
' parent node's database adapter. The isLoaded flag, set by both constructors and by
' OnDeserialized, keeps those checks off while deserialization fills members one at a time. The
' instance Validate turns the value into a string and delegates to the shared Validate, which
' handles empty values first and then the upper and lower limits.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.Tools

Namespace ApplicationModel

    <DataContract()>
    Partial Public Class StringProperties
        Inherits NullableDataProperties

        ''' <summary>
        ''' Stays False while members are being deserialized, so CheckLength doesn't throw when
        ''' MinLength arrives before a matching MaxLength.
        ''' </summary>
        Private isLoaded As Boolean

        ''' <summary>
        ''' Usually this should be set accoring to the database adapter specific database
        ''' Probablly it can always be large, but I am not sure about this.
        ''' However even if we db adapter specific, the schema should hold an absolute value
        ''' as the schema must be fully independent. 
        ''' Only the time on constructing it will it check in the constructor when based on
        ''' a metadata dbtable it will be constructed.
        ''' </summary>
        <DataMember()>
        <Browsable(False)>
        Public Property MaxStringSize As Integer?

        ''' <summary>
        ''' New instances start with a 255-character limit.
        ''' </summary>
        Private _MaxLength As Integer = 255
        <DataMember()>
        <Browsable(True)>
        <Category("StringProperties")>
        <Description("Maximum string length.")>
        Public Property MaxLength As Integer
            Get
                Return _MaxLength
            End Get
            Set(ByVal Value As Integer)
                If _MaxLength <> Value Then
                    ' Checks the pair with the proposed maximum before storing it. Example: with
                    ' MinLength 10, setting 5 throws and MaxLength stays unchanged.
                    CheckLength(_MinLength, Value)
                    _MaxLength = Value
                    RaisePropertyChanged("MaxLength")
                    ' Also announces DataProperties, which Size depends on through MaxLength.
                    RaisePropertyChanged("DataProperties")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The maximum size in terms of length to save in the database
        ''' </summary>
        Public Overrides ReadOnly Property Size As Integer
            Get
                Return MaxLength
            End Get
        End Property

        Private _MinLength As Integer
        <DataMember()>
        <Browsable(True)>
        <Category("StringProperties")>
        <Description("Minimum string length.")>
        Public Property MinLength As Integer
            Get
                Return _MinLength
            End Get
            Set(ByVal Value As Integer)
                If _MinLength <> Value Then
                    ' Checks the proposed minimum against the current maximum. Example: with
                    ' MaxLength 255, setting 300 throws.
                    CheckLength(Value, _MaxLength)
                    _MinLength = Value
                    RaisePropertyChanged("MinLength")
                End If
            End Set
        End Property

        Private Sub CheckLength(min As Integer, max As Integer)
            If isLoaded = False Then Return
            If min > max Then
                Throw New ApplicationException("String maximum length must be greater or equal to minimum length.")
            End If
            ' The cap applies only when MaxStringSize has a value. Example: MaxStringSize 4000
            ' with a requested maximum of 5000 throws.
            If MaxStringSize IsNot Nothing AndAlso max > MaxStringSize Then
                Throw New ApplicationException("String maximum length exceeds database maximum length.")
            End If
        End Sub

        Public Sub New()
            isLoaded = True
        End Sub

        Public Sub New(dataField As DataField)
            Me.DataField = dataField
            ' MaxStringSize is taken from the adapter before isLoaded is set, so later edits are
            ' capped, but the default 255 is not checked at construction.
            MaxStringSize = dataField.ParentNode.DBAdapter.MaxStringSize
            isLoaded = True
        End Sub

        <OnDeserialized>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            isLoaded = True
        End Sub

        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            ' The argument is a function result, so the string that the shared Validate writes
            ' back through ByRef does not reach the caller's value.
            Return StringProperties.Validate(StringFunctions.ObjectToString(value), _MinLength, _MaxLength, NotNull, targetIsMandatory)
        End Function

        Public Overloads Shared Function Validate(ByRef value As String, minLength As Integer, maxLength As Integer, notNull As Boolean, targetIsMandatory As Boolean) As DataValidationResult
            Dim validationResult As New DataValidationResult

            ' An empty value is judged only by notNull and targetIsMandatory, before any length
            ' check. Example: minLength 3, "" and notNull False give a valid null.
            If value Is Nothing OrElse value.ToString() = "" Then
                If notNull AndAlso targetIsMandatory Then
                    validationResult.IsValid = False
                    validationResult.Message = Resources.GetString("ExprValueMustNotBeNull")
                    Return validationResult
                Else
                    validationResult.IsValid = True
                    validationResult.Message = Resources.GetString("ExprValidNullValue")
                    Return validationResult
                End If
            End If

            Dim stringValue As String = value.ToString()

            ' A maxLength of zero or less means no upper limit. The maximum is checked before the
            ' minimum. Example: maxLength 5 with "abcdefg" fails with [MaxLength] 5 and
            ' [ActualLength] 7.
            If maxLength > 0 AndAlso stringValue.Length > maxLength Then
                validationResult.IsValid = False
                Dim reps As New Dictionary(Of String, String)
                reps.Add("[MaxLength]", maxLength.ToString(M4App.CurrentCulture))
                reps.Add("[ActualLength]", stringValue.Length.ToString(M4App.CurrentCulture))
                validationResult.Message = Resources.GetString("ExprMaxLengthExceeded", reps)
                Return validationResult
            ElseIf stringValue.Length < minLength Then
                validationResult.IsValid = False
                Dim reps As New Dictionary(Of String, String)
                reps.Add("[MinLength]", minLength.ToString(M4App.CurrentCulture))
                reps.Add("[ActualLength]", stringValue.Length.ToString(M4App.CurrentCulture))
                validationResult.Message = Resources.GetString("ExprMinLengthNotReached", reps)
                Return validationResult
            Else
                ' Only a passing value is written back through the ByRef parameter.
                value = stringValue
                validationResult.IsValid = True
                validationResult.Message = Resources.GetString("ExprValueIsValidString")
                Return validationResult
            End If
        End Function

    End Class

End Namespace
