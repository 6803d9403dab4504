' Raises ElapsedMinute on every one-minute tick and Elapsed10Minute on every tenth tick, from a
' timer started at construction.
Imports System.Timers

Namespace App
Public Class TimerEvents

    Private WithEvents timer As Timer

    Public Sub New()
        timer = New Timer
        timer.Interval = 60000
        timer.Start()
    End Sub

    Private counter As Integer
    ''' <summary>
    ''' On the tenth tick ElapsedMinute fires first, then Elapsed10Minute, and counter resets to 0;
    ''' handlers run on a thread-pool thread.
    ''' </summary>
    Private Sub OnTimerElapsed(sender As Object, e As ElapsedEventArgs) Handles timer.Elapsed
        counter += 1
        RaiseEvent ElapsedMinute()
        If counter = 10 Then
            RaiseEvent Elapsed10Minute()
            counter = 0
        End If
    End Sub

    Public Event ElapsedMinute()
    Public Event Elapsed10Minute()

End Class
End Namespace
