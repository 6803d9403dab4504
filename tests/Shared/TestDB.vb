Imports GALNOTIA
Imports GALNOTIA.ApplicationModel

''' <summary>
''' The MariaDB/MySQL test database of this machine, from M4TEST_DB_SERVER, M4TEST_DB_NAME,
''' M4TEST_DB_USER and M4TEST_DB_PASSWORD (defaults: 127.0.0.1, m4test, m4test, m4test).
''' </summary>
Public Module TestDB

    Private Function Setting(name As String, defaultValue As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), defaultValue, value)
    End Function

    ''' <summary>A MySQL definition of the test database; the password may be replaced.</summary>
    Public Function NewDefinition(Optional password As String = Nothing) As DBDefinition
        Return New DBDefinition With {
            .DBType = DBType.MySql,
            .ServerName = Setting("M4TEST_DB_SERVER", "127.0.0.1"),
            .SchemaName = Setting("M4TEST_DB_NAME", "m4test"),
            .UserName = Setting("M4TEST_DB_USER", "m4test"),
            .Password = If(password, Setting("M4TEST_DB_PASSWORD", "m4test"))}
    End Function

    Private _Definition As DBDefinition

    ''' <summary>Makes the test database the program's selected DB (once) and returns it.</summary>
    Public Function UseTestDB() As DBDefinition
        If _Definition Is Nothing Then
            _Definition = NewDefinition()
            M4App.DBDefinition = _Definition
        End If
        Return _Definition
    End Function

End Module
