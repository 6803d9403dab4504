' Keeps record locks as rows in one lock table, one row per locked M4ID, each tagged with the
' owning session, user, start time and last-alive time. GetOrSetLock is the entry point: it reads
' the row for an ID, then inserts a lock for the current session when none exists or the old one
' is stale, and otherwise reports who holds it. Staleness is AliveDate measured against
' AppSettings.LockExpireMinutes, so a session keeps its locks by calling UpdateAliveDate more
' often than that. ClearExpiredLocks and ClearSessionLocks sweep rows by age or by session, and
' RemoveSelfLock or RemoveLock release single records.
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Exceptions

Namespace DataAdapter
''' <summary>
''' Adds no state; the message goes straight to StandardException.
''' </summary>
Public Class UpdateIDFieldsException
    Inherits StandardException
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Each instance works on the single table named by its LockTable value. Every statement is scoped
''' within that table by M4ID, SessionID or AliveDate.
''' </summary>
Public Class LockAdapter

    'Sperrung eines Stammdatensatzes

    Private lockTableName As String

    Public Sub New(lockTable As LockTable)
        ' The enum value's name becomes the table name, placed between the adapter's identifier
        ' quotes in every statement.
        Me.lockTableName = lockTable.ToString
    End Sub

    ''' <summary>
    ''' Callers check IsSelfLock on the result. True means the current session now holds the lock;
    ''' False means another session does, and the other fields describe that holder. A Nothing ID
    ''' throws at once. With LockExpireMinutes at 30, a lock last alive 31 minutes ago is removed
    ''' and replaced by one for this session, while one alive 30 minutes ago still blocks.
    ''' </summary>
    Public Function GetOrSetLock(m4ID As Guid?) As LockData
        Dim lockData As LockData = New LockData
        Dim dataRow As DataRow

        If m4ID Is Nothing Then Throw New ArgumentNullException("m4ID")
        dataRow = ReadLock(m4ID.Value)
        If dataRow Is Nothing Then
            Return CreateNewLock(m4ID.Value)
        ElseIf IsExpired(dataRow) Then
            RemoveLock(m4ID.Value)
            Return CreateNewLock(m4ID.Value)
        Else
            lockData.M4ID = m4ID.Value
            ' The stored session value goes through ConvertToGuid before it is compared with the
            ' current session below.
            lockData.SessionID = M4App.DBAdapter.ConvertToGuid(dataRow("SessionID"))
            lockData.UserName = dataRow("Username").ToString
            lockData.StartDate = CDate(dataRow("StartDate"))
            lockData.AliveDate = CDate(dataRow("AliveDate"))
            If lockData.SessionID = M4App.Session.SessionID Then lockData.IsSelfLock = True
            Return lockData
        End If
    End Function

    ''' <summary>
    ''' Both timestamps start at AppTime, so the new lock's expiry window begins at once. The row
    ''' that WriteLock inserts takes its SessionID from the current session, not from this LockData.
    ''' </summary>
    Private Function CreateNewLock(m4ID As Guid) As LockData
        Dim lockData As New LockData
        lockData.M4ID = m4ID
        lockData.AliveDate = M4App.AppTime
        lockData.StartDate = M4App.AppTime
        lockData.UserName = M4App.UserFullName
        lockData.IsSelfLock = True
        ' When another session's insert came first, its lock is read and returned instead.
        If Not Me.WriteLock(lockData) AndAlso ReadLock(m4ID) IsNot Nothing Then Return GetOrSetLock(m4ID)
        Return lockData
    End Function

    ''' <summary>
    ''' The comparison is strictly greater than, so a lock exactly LockExpireMinutes old is still
    ''' live. AliveDate is written from AppTime in this class, so both sides use the same clock.
    ''' </summary>
    Private Function IsExpired(row As DataRow) As Boolean
        If (M4App.AppTime - CDate(row("AliveDate"))).TotalMinutes > M4App.AppSettings.LockExpireMinutes Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any exception from the insert becomes False instead of propagating. This is how
    ''' CreateNewLock learns that the insert did not go through.
    ''' </summary>
    Private Function WriteLock(lockData As LockData) As Boolean
        Dim appTime As DateTime = M4App.AppTime
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter

        sql = "INSERT INTO " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "(" & leftQuote & "M4ID" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "SessionID" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "Username" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "StartDate" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "AliveDate" & rightQuote & ")"
        sql &= vbCrLf & "VALUES(@M4ID, @SessionID, @Username, @StartDate, @AliveDate)"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = lockData.M4ID
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = M4App.Session.SessionID
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@Username"
        parameter.DataType = ApplicationModel.DataType.StringData
        parameter.Value = lockData.UserName
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@StartDate"
        parameter.DataType = ApplicationModel.DataType.DateTimeData
        parameter.Value = lockData.StartDate
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = ApplicationModel.DataType.DateTimeData
        parameter.Value = lockData.AliveDate
        command.Parameters.Add(parameter)

        Try
            M4App.DBAdapter.Execute(command)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a row only when exactly one matches. Zero rows and several rows both give Nothing,
    ''' which GetOrSetLock then treats as unlocked.
    ''' </summary>
    Private Function ReadLock(m4ID As Guid) As DataRow
        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim dataTable As DataTable
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "SELECT"
        sql &= vbCrLf & leftQuote & "SessionID" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "Username" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "StartDate" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "AliveDate" & rightQuote
        sql &= vbCrLf & "FROM " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"

        command = New DBCommand(sql)
        parameter = New Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = m4ID
        command.Parameters.Add(parameter)

        dataTable = M4App.DBAdapter.GetTable(command)

        If dataTable.Rows.Count = 1 Then
            ReadLock = dataTable.Rows(0)
        Else
            ReadLock = Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes the lock for this ID whoever owns it. GetOrSetLock uses it to drop an expired lock
    ''' before taking a new one.
    ''' </summary>
    Public Sub RemoveLock(m4ID As Guid)
        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "DELETE FROM " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"

        command = New DBCommand(sql)
        parameter = New Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = m4ID
        command.Parameters.Add(parameter)
        M4App.DBAdapter.Execute(command)
    End Sub

    ''' <summary>
    ''' Deletes the lock only if the current session owns it, so on a record locked by someone else
    ''' the row stays and no error is raised.
    ''' </summary>
    Public Sub RemoveSelfLock(m4ID As Guid)
        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "DELETE FROM " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"
        sql &= vbCrLf & "AND " & leftQuote & "SessionID" & rightQuote & " = @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = m4ID
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = M4App.Session.SessionID
        command.Parameters.Add(parameter)

        M4App.DBAdapter.Execute(command)

    End Sub

    ''' <summary>
    ''' Refreshes AliveDate on every lock of the given session in one statement and returns the
    ''' affected row count, which is zero when the session holds none. Locks not refreshed within
    ''' LockExpireMinutes count as expired for GetOrSetLock and ClearExpiredLocks.
    ''' </summary>
    Public Function UpdateAliveDate(sessionID As Guid) As Integer
        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "UPDATE " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "Set " & leftQuote & "AliveDate" & rightQuote & " = @AliveDate"
        sql &= vbCrLf & "WHERE " & leftQuote & "SessionID" & rightQuote & " = @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = ApplicationModel.DataType.DateTimeData
        parameter.Value = M4App.AppTime
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)

    End Function

    ''' <summary>
    ''' Wraps ClearExpiredLocks so callers get False instead of an exception; the count of deleted
    ''' rows is dropped.
    ''' </summary>
    Public Function TryClearExpiredLocks() As Boolean
        Try
            ClearExpiredLocks()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 and touches nothing while no database adapter exists.
    ''' </summary>
    Public Function ClearExpiredLocks() As Integer
        If M4App.DBAdapter Is Nothing Then Return 0

        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "DELETE FROM " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "AliveDate" & rightQuote & " < @AliveDate"

        command = New DBCommand(sql)

        ' With AppTime at 10:00 and LockExpireMinutes at 30, the cutoff is 9:30. A lock last alive
        ' at 9:29 is deleted and one at 9:30 stays, matching IsExpired's strict comparison.
        parameter = New Parameter
        parameter.Name = "@AliveDate"
        parameter.DataType = ApplicationModel.DataType.DateTimeData
        ' The same LockExpireMinutes as IsExpired, so only locks it would treat as expired are
        ' deleted.
        parameter.Value = M4App.AppTime.AddMinutes(-M4App.AppSettings.LockExpireMinutes)
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)
    End Function

    ''' <summary>
    ''' Same pattern as TryClearExpiredLocks, applied to one session's locks.
    ''' </summary>
    Public Function TryClearSessionLocks(sessionID As Guid) As Boolean
        Try
            ClearSessionLocks(sessionID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every lock of the given session across all records in this table and returns the
    ''' count. Unlike RemoveSelfLock, the session comes in as a parameter and need not be the
    ''' current one.
    ''' </summary>
    Public Function ClearSessionLocks(sessionID As Guid) As Integer
        If M4App.DBAdapter Is Nothing Then Return 0

        Dim sql As String
        Dim command As DBCommand
        Dim parameter As Parameter
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        sql = "DELETE FROM " & leftQuote & Me.lockTableName & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "SessionID" & rightQuote & " = @SessionID"

        command = New DBCommand(sql)

        parameter = New Parameter
        parameter.Name = "@SessionID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = sessionID
        command.Parameters.Add(parameter)

        Return M4App.DBAdapter.Execute(command)
    End Function

End Class
End Namespace
