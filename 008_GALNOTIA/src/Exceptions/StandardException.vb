Namespace Exceptions
    ''' <summary>
    ''' Base of the program's own exceptions. Besides the message shown to the user it carries a
    ''' technical and an internal message for the log, a severity, and the time and GUID under
    ''' which it is logged and reported.
    ''' </summary>
    Public Class StandardException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
            ' The inner exception's ToString, with its type, message and stack trace, becomes the
            ' technical message for the log.
            If inner IsNot Nothing Then TechnicalMessage = inner.ToString()
        End Sub

        Public Sub New(message As String, technicalMessage As String)
            MyBase.New(message)
            Me.TechnicalMessage = technicalMessage
        End Sub

        Public Property TechnicalMessage As String

        Public Property InternalMessage As String

        ''' <summary>
        ''' This stays Exception unless a caller sets another severity.
        ''' </summary>
        Public Property Severity As ExceptionSeverity = ExceptionSeverity.Exception

        ''' <summary>
        ''' CreateDate and GUID are fixed when the instance is constructed, so each exception
        ''' carries its own time and identifier.
        ''' </summary>
        Public ReadOnly Property CreateDate As Date = Date.Now

        Public ReadOnly Property GUID As Guid = Guid.NewGuid()

    End Class

    Public Class UnexpectedDataTypeException
        Inherits StandardException

        Public Sub New(dataType As ApplicationModel.DataType)
            ' For example, DataType.StringData gives "Unexpected data type: StringData".
            Me.New("Unexpected data type: " & dataType.ToString(), dataType)
        End Sub

        Public Sub New(message As String, dataType As ApplicationModel.DataType)
            MyBase.New(message)
            Me.DataType = dataType
        End Sub

        Public ReadOnly Property DataType As ApplicationModel.DataType
    End Class

    Public Class UnexpectedTypeException
        Inherits StandardException

        Public Sub New(value As Object)
            ' For example, 5 gives "Unexpected type or value: Int32 5", and Nothing gives "...:
            ' Nothing".
            MyBase.New("Unexpected type or value: " & If(value Is Nothing, "Nothing", value.GetType().Name & " " & value.ToString()))
        End Sub
    End Class

    Public Class DBConnectionException
        Inherits StandardException

        Public Sub New(message As String, dbDefinition As ApplicationModel.DBDefinition, inner As Exception)
            MyBase.New(message, inner)
            Me.DBDefinition = dbDefinition
        End Sub

        Public ReadOnly Property DBDefinition As ApplicationModel.DBDefinition
    End Class

    Public Class DBExecutionException
        Inherits StandardException

        Public Sub New(message As String, command As DBInterface.DBCommand)
            MyBase.New(message)
            Me.Command = command
            ' Without an inner exception, the SQL text goes into TechnicalMessage.
            If command IsNot Nothing Then TechnicalMessage = command.CommandText
        End Sub

        Public Sub New(message As String, command As DBInterface.DBCommand, dbDefinition As ApplicationModel.DBDefinition, inner As Exception)
            MyBase.New(message, inner)
            Me.Command = command
            Me.DBDefinition = dbDefinition
            ' Here TechnicalMessage already holds the inner exception's text from the base
            ' constructor, so the SQL text goes into InternalMessage instead.
            If command IsNot Nothing Then InternalMessage = command.CommandText
        End Sub

        Public ReadOnly Property Command As DBInterface.DBCommand

        Public ReadOnly Property DBDefinition As ApplicationModel.DBDefinition
    End Class
End Namespace
