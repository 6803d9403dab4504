' Tracks one application session identified by a lazily created Guid, keeping its database record
' alive and reporting it to the external service. OpenSession first clears expired sessions,
' writes this session's heartbeat and starts a one-minute timer, then registers the session with
' the service. Each timer tick repeats the heartbeat and refreshes the alive dates of the edit and
' open locks. CloseSession stops the timer, deregisters from the service only if registration
' succeeded, and removes the database record.
Imports GALNOTIA.Tools
Imports GALNOTIA.Exceptions
Imports GALNOTIA.Service

Namespace App
Public Class Session
    Private isRegistererd As Boolean

    Public ReadOnly Property SessionID() As Guid
        Get
            ' Guid = Nothing compares with Guid.Empty, so the ID is made on first read and stays
            ' the same for the instance's life.
            If _SessionID = Nothing Then
                _SessionID = Guid.NewGuid
            End If
            Return _SessionID
        End Get
    End Property
    Private _SessionID As Guid
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _IsOpen
        End Get
    End Property
    Private _IsOpen As Boolean

#Region "sub new and open"
    ''' <summary>
    ''' Both steps log their own failures, so the session is marked open even if the database or
    ''' service calls failed.
    ''' </summary>
    Public Sub OpenSession()
        SetSession()
        RegisterSession()
        _IsOpen = True
    End Sub

    Private Sub SetSession()
        Try
            'clean up any old, crashed sessions
            DataAdapter.SessionAdapter.ClearExpiredSessions()
            ' Writes the heartbeat at once so the session exists before the first tick; disposing
            ' any earlier timer keeps a repeated OpenSession from leaving two timers running.
            DoRepeatedDBTasks()
            If timer IsNot Nothing Then timer.Dispose()
            timer = New Timers.Timer(1000 * 60)
            timer.Start()
        Catch ex As Exception
            LogManager.LogException(New StandardException("Exception in Session.SetSession: " & ex.Message, ex))
        End Try
    End Sub
    Private Sub RegisterSession()
        Try
            'register the app with the external service
            GALNOTIA.Service.M4Adapter.SetSession(New SessionRequest With {.SessionID = SessionID, .AddressKey = Tools.Network.GetSessionHash, .Version = M4App.AppProperties.Version})
            isRegistererd = True
        Catch ex As Exception
            LogManager.LogException(New StandardException("Exception in Session.RegisterSession: " & ex.Message, ex))
        End Try
    End Sub
#End Region

#Region "close session"
    Public Sub CloseSession()
        ' Stopping the timer first keeps new ticks from rewriting the session record after it is
        ' cleared below.
        If timer IsNot Nothing Then
            timer.Dispose()
            timer = Nothing
        End If
        Try
            If isRegistererd Then
                Try
                    ' CloseSession sends only the SessionID, leaving AddressKey and Version unset;
                    ' isRegistererd is cleared only when this call succeeds.
                    GALNOTIA.Service.M4Adapter.SetSession(New SessionRequest With {.SessionID = SessionID})
                    isRegistererd = False
                Catch ex As Exception
                    LogManager.LogException(New StandardException("Exception in Session.ClearSession: " & ex.Message, ex))
                End Try
            End If

            If M4App.DBAdapter IsNot Nothing Then
                DataAdapter.SessionAdapter.ClearSession(SessionID)
            End If
        Catch ex As Exception
            LogManager.LogException(New StandardException("Exception in Session.ClearSession: " & ex.Message, ex))
        End Try
    End Sub
#End Region

    Private WithEvents timer As Timers.Timer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so this runs off the UI thread
    ''' and can overlap a slow earlier run.
    ''' </summary>
    Private Sub OnTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer.Elapsed
        DoRepeatedDBTasks()
    End Sub
    Private Sub DoRepeatedDBTasks()
        Try
            'only do this when db adapter is initiated - else error from login.vb or changeable credentials window
            If M4App.DBAdapter IsNot Nothing Then
                ' The session row and both lock adapters are stamped with this SessionID each
                ' minute; an exception in any call skips the rest for that tick and is only
                ' logged.
                DataAdapter.SessionAdapter.WriteSession(SessionID)
                M4App.EditLockAdapter.UpdateAliveDate(SessionID)
                M4App.OpenLockAdapter.UpdateAliveDate(SessionID)
            End If
        Catch ex As Exception
            LogManager.LogException(New StandardException("Exception in Session.DoRepeatedDBTasks: " & ex.Message, ex))
        End Try
    End Sub

End Class
End Namespace
