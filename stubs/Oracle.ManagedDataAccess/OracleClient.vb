' Stand-in for the Oracle client (Oracle.ManagedDataAccess), which no registry here serves for
' .NET Framework: only the members M4OracleAdapter calls. There is no Oracle server here either,
' so a connection never opens and everything that needs one says so.
Namespace Oracle.ManagedDataAccess.Client

    ''' <summary>The parameter types the adapter binds.</summary>
    Public Enum OracleDbType
        Clob
        [Date]
        [Decimal]
        Int16
        Int64
        IntervalDS
        NVarchar2
        Raw
    End Enum

    Public Class OracleConnection
        Implements IDisposable

        Friend Const NotOpenMessage As String = "The Oracle connection is not open."

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property ConnectionString As String

        ''' <summary>
        ''' Fixed at Closed, because Open always throws here; the real OracleConnection reports Open
        ''' once Open succeeds.
        ''' </summary>
        Public ReadOnly Property State As ConnectionState = ConnectionState.Closed

        Public Sub Open()
            Throw New InvalidOperationException("Cannot open an Oracle connection: this build holds only a stand-in for the Oracle client, and no Oracle server can be reached from it.")
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            Throw New InvalidOperationException(NotOpenMessage)
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OracleTransaction
        Implements IDisposable

        Public Sub Commit()
            Throw New InvalidOperationException(OracleConnection.NotOpenMessage)
        End Sub

        Public Sub Rollback()
            Throw New InvalidOperationException(OracleConnection.NotOpenMessage)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OracleParameter
        Public Property ParameterName As String
        Public Property OracleDbType As OracleDbType
        Public Property Direction As ParameterDirection = ParameterDirection.Input
        Public Property Value As Object
    End Class

    Public Class OracleCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As OracleConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer
        Public Property Connection As OracleConnection
        ''' <summary>
        ''' A plain List of parameters, where the real OracleCommand exposes an
        ''' OracleParameterCollection.
        ''' </summary>
        Public ReadOnly Property Parameters As New List(Of OracleParameter)

        Public Function ExecuteNonQuery() As Integer
            Throw New InvalidOperationException(OracleConnection.NotOpenMessage)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OracleDataAdapter
        Implements IDisposable

        Public Sub New(selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public ReadOnly Property SelectCommand As OracleCommand

        Public Function Fill(dataTable As DataTable) As Integer
            Throw New InvalidOperationException(OracleConnection.NotOpenMessage)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
