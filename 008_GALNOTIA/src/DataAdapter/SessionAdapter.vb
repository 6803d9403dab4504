' Keeps an M4Sessions table as a heartbeat registry, one row per session with its ID, user name,
' start time and last alive time. WriteSession refreshes AliveDate and inserts a row only when the
' update touched nothing. A session counts as stale once its AliveDate falls more than five
' minutes behind M4App.AppTime: ClearExpiredSessions deletes such rows and
' GetNumberOfOtherSessions skips them. To stay visible to others, a session must be written again
' within each five-minute window. All statements run through M4App.DBAdapter, with identifiers
' wrapped in its quote strings.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

Namespace DataAdapter

Public Class SessionAdapter

    ''' <summary>
    ''' Relies on the affected-row count. A result of 0 means no row exists for this ID, so one is
    ''' inserted.
    ''' </summary>
    Public Shared Sub WriteSession(sessionID As Guid)

        If UpdateSession(sessionID) = 0 Then InsertSession(sessionID)

    End Sub

    ''' <summary>
    ''' Changes only AliveDate. Username and StartDate keep the values written at insert. Returns
    ''' the number of rows updated, which WriteSession uses to decide whether to insert.
    ''' </summary>
    Public Shared Function UpdateSession(sessionID As Guid) As Integer

        Dim sql As String
        Dim command As DBCommand
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As Parameter

        sql = "UPDATE " & leftQuote & "M4Sessions" & rightQuote
        sql &= vbNewLine & "Set " & leftQuote & "AliveDate" & rightQuote & " = @AliveDate"
        sql &= vbNewLine & "WHERE " & leftQuote & "SessionID" & rightQuote & " = @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = DataType.DateTimeData
        parameter.Value = M4App.AppTime
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)

    End Function

    ''' <summary>
    ''' Does not check for an existing row, so it is meant to follow an update that returned 0.
    ''' </summary>
    Public Shared Sub InsertSession(sessionID As Guid)

        Dim sql As String
        Dim command As DBCommand
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As Parameter

        sql = "INSERT INTO " & leftQuote & "M4Sessions" & rightQuote
        sql &= vbNewLine & "(" & leftQuote & "SessionID" & rightQuote & ","
        sql &= vbNewLine & leftQuote & "Username" & rightQuote & ","
        sql &= vbNewLine & leftQuote & "StartDate" & rightQuote & ","
        sql &= vbNewLine & leftQuote & "AliveDate" & rightQuote & ")"

        ' A single @AppTime parameter fills both StartDate and AliveDate, so a new session starts
        ' with the two dates equal.
        sql &= vbNewLine & "VALUES(@SessionID, @Username, @AppTime, @AppTime)"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@Username"
        parameter.DataType = DataType.StringData
        parameter.Value = M4App.UserFullName
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@AppTime"
        parameter.DataType = DataType.DateTimeData
        parameter.Value = M4App.AppTime
        command.Parameters.Add(parameter)

        M4App.DBAdapter.Execute(command)

    End Sub

    ''' <summary>
    ''' Deletes every session whose AliveDate is strictly earlier than AppTime minus five minutes
    ''' and returns the number removed. For example, at 10:00 a session last alive at 09:54 is
    ''' deleted and one at 09:55 is kept.
    ''' </summary>
    Public Shared Function ClearExpiredSessions() As Integer

        Dim sql As String
        Dim command As DBCommand
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As Parameter

        sql = "DELETE FROM " & leftQuote & "M4Sessions" & rightQuote
        sql &= vbNewLine & "WHERE " & leftQuote & "AliveDate" & rightQuote & " < @AliveDate"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = DataType.DateTimeData
        parameter.Value = M4App.AppTime.AddMinutes(-5)
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)

    End Function

    ''' <summary>
    ''' Deletes the given session's row and returns the number removed.
    ''' </summary>
    Public Shared Function ClearSession(sessionID As Guid) As Integer

        Dim sql As String
        Dim command As DBCommand
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As Parameter

        sql = "DELETE FROM " & leftQuote & "M4Sessions" & rightQuote
        sql &= vbNewLine & "WHERE " & leftQuote & "SessionID" & rightQuote & " = @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)

    End Function

    ''' <summary>
    ''' Counts the sessions other than the given one that were kept alive within the last five
    ''' minutes, the other connected users.
    ''' </summary>
    Public Shared Function GetNumberOfOtherSessions(sessionID As Guid) As Integer

        Dim sql As String
        Dim command As DBCommand
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As Parameter

        sql = "SELECT COUNT(*) AS NUM"
        sql &= vbNewLine & "FROM " & leftQuote & "M4Sessions" & rightQuote
        sql &= vbNewLine & "WHERE " & leftQuote & "AliveDate" & rightQuote & " >= @AliveDate"
        sql &= vbNewLine & "AND " & leftQuote & "SessionID" & rightQuote & " <> @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = DataType.DateTimeData
        ' Uses the same five-minute cutoff as ClearExpiredSessions, but with >= where that method
        ' uses <. For a given AppTime, every session is therefore either expired or counted, never
        ' both.
        parameter.Value = M4App.AppTime.AddMinutes(-5)
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        Dim dataTable As DataTable = M4App.DBAdapter.GetTable(command)

        ' Falls back to 0 unless exactly one result row comes back.
        If dataTable.Rows.Count = 1 Then
            Return CInt(dataTable.Rows(0)("NUM"))
        Else
            Return 0
        End If

    End Function

End Class

End Namespace
