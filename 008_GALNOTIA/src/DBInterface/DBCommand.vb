Namespace DBInterface
    ''' <summary>
    ''' An adapter-neutral command: the adapter turns it into its client's command, with the
    ''' parameters typed by their DataType.
    ''' </summary>
    Public Class DBCommand

        Public Sub New()
        End Sub

        Public Sub New(commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Property CommandText As String

        Public Property CommandType As CommandType = CommandType.Text

        Public Property CommandTimeout As Integer = 30

        Public ReadOnly Property Parameters As New List(Of Parameter)

    End Class

    Public Class Parameter

        Public Property Name As String

        Public Property Value As Object

        ''' <summary>Callers that don't set it pass strings.</summary>
        Public Property DataType As ApplicationModel.DataType = ApplicationModel.DataType.StringData

        Public Property Size As Integer

        Public Property Direction As ParameterDirection = ParameterDirection.Input

    End Class
End Namespace
