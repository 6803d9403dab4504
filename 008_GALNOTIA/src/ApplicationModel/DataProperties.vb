' Defines the common validation contract for field data types: each subclass implements Validate,
' and Test and TestAndUpdate turn an invalid result into a System.Data.DataException carrying the
' result message. BasicValidation gives subclasses a shared null-and-type check that treats an
' empty string like Nothing. GetDataProperties is the factory that picks the concrete subclass
' from a field's DataType.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

    ''' <summary>
    ''' Base class defining the data type and general rules and regulations for a single data field or column
    ''' </summary>
    <DataContract()>
    Public MustInherit Class DataProperties
        Inherits DataObject

        ''' <summary>
        ''' Not serialized, so the link back to the field has to be set again after loading.
        ''' </summary>
        Private _DataField As DataField

        <IgnoreDataMember>
        <Browsable(False)>
        Public Property DataField As DataField
            Get
                Return Me._DataField
            End Get
            Set(value As DataField)
                Me._DataField = value
            End Set
        End Property


        ''' <summary>
        ''' Defaults to the runtime class name, for example "StringProperties", unless a subclass
        ''' overrides it.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public Overridable ReadOnly Property Header As String
            Get
                Return Me.GetType.Name
            End Get
        End Property

        ''' <summary>
        ''' The base class reports a size of 0 and subclasses override it where a length applies.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public Overridable ReadOnly Property Size As Integer
            Get
                Return 0
            End Get
        End Property

        <IgnoreDataMember>
        <Browsable(False)>
        Public Overridable ReadOnly Property IsNullable As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Test value by throwing a DataException if value is invalid.
        ''' </summary>
        ''' <exception cref="DataException">Value is invalid. The exception message contains details.</exception>
        Public Sub Test(value As Object, targetIsMandatory As Boolean)
            Dim validationResult As DataValidationResult = Me.Validate(value, targetIsMandatory)
            If validationResult.IsValid = False Then
                Throw New System.Data.DataException(validationResult.Message)
            End If
        End Sub


        ''' <summary>
        ''' The short form treats the target as mandatory, so a null value fails whenever the
        ''' subclass passes notNull.
        ''' </summary>
        Public Sub Test(value As Object)
            Me.Test(value, True)
        End Sub


        ''' <summary>
        ''' Test value and update by throwing a DataException if value is invalid.
        ''' </summary>
        ''' <exception cref="DataException">Value is invalid. The exception message contains details.</exception>
        Public Sub TestAndUpdate(ByRef value As Object, targetIsMandatory As Boolean)
            ' Value is passed ByRef so a subclass's Validate can replace it, and the caller then
            ' sees the replaced value; failure throws exactly as Test does.
            Dim validationResult As DataValidationResult = Me.Validate(value, targetIsMandatory)
            If validationResult.IsValid = False Then
                Throw New System.Data.DataException(validationResult.Message)
            End If
        End Sub


        ''' <summary>
        ''' Unlike Test, this short form passes targetIsMandatory False, so a null value is
        ''' accepted.
        ''' </summary>
        Public Sub TestAndUpdate(ByRef value As Object)
            Me.TestAndUpdate(value, False)
        End Sub


        Public Function Validate(ByRef value As Object) As DataValidationResult
            Return Me.Validate(value, True)
        End Function


        Public MustOverride Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult


        ''' <summary>
        ''' Nothing and an empty string count as null and fail only when both notNull and
        ''' targetIsMandatory are True. Any other value must be assignable to T; for example, T
        ''' Integer with the string "5" fails and the message is filled with both type names.
        ''' </summary>
        Protected Function BasicValidation(ByRef value As Object, T As Type, notNull As Boolean, targetIsMandatory As Boolean) As DataValidationResult

            Dim result As New DataValidationResult

            ' A missing type is a caller error, so it throws instead of returning an invalid
            ' result.
            If T Is Nothing Then
                Throw New System.ArgumentNullException("T")
            End If

            If value Is Nothing OrElse value.ToString = "" Then
                If notNull AndAlso targetIsMandatory Then
                    result.IsValid = False
                    result.Message = Tools.Resources.GetString("ExprValueMustNotBeNull")
                    Return result
                Else
                    'everything is fine
                End If

            Else

                If T.IsAssignableFrom(value.GetType) = False Then
                    result.IsValid = False

                    Dim hlp As New Dictionary(Of String, String)
                    hlp.Add("[CorrectType]", T.ToString)
                    hlp.Add("[ActualType]", value.GetType.ToString)

                    result.Message = Tools.Resources.GetString("ExprWrongValueType", hlp)
                    Return result
                Else
                    'everything is fine
                End If

            End If

            result.IsValid = True
            result.Message = Tools.Resources.GetString("ExprValueIsValid")
            Return result

        End Function


        ''' <summary>
        ''' Only GuidProperties and StringProperties receive the field in their constructors; the
        ''' other types are created without it.
        ''' </summary>
        Public Shared Function GetDataProperties(dataField As DataField) As DataProperties

            If dataField Is Nothing Then
                Throw New ArgumentNullException("dataField")
            End If

            Select Case dataField.DataType
            Case DataType.AutoIncrementData
                Return New AutoIncrementProperties
            Case DataType.BooleanData
                Return New BooleanProperties
            Case DataType.DateData
                Return New DateProperties
            Case DataType.DateTimeData
                Return New DateTimeProperties
            Case DataType.DecimalData
                Return New DecimalProperties
            Case DataType.GUIDData
                Return New GuidProperties(dataField)
            Case DataType.IntegerData
                Return New IntegerProperties
            Case DataType.StringData
                Return New StringProperties(dataField)
            Case DataType.TimeData
                Return New TimeSpanProperties
            Case DataType.ImagePathData
                Return New ImagePathProperties
            ' A DataType with no mapping here throws instead of returning Nothing.
            Case Else
                Throw New Exceptions.UnexpectedDataTypeException(dataField.DataType)
            End Select

        End Function


    End Class

End Namespace
