' Provides a window that acts as the remote party against a PhoneTestSystem. Its buttons dial,
' answer or clear calls through the phone system's remote methods, taking the numbers and the
' selected call from a VoiceAdapterView. Call events raised by the phone system are passed on to
' that view, with integer call IDs turned into invariant-culture strings. IDs read back from the
' view are converted with CInt. Closing only hides the window, so the same instance stays
' subscribed to the phone system's events.
Imports System.ComponentModel
Imports GALNOTIA
Imports GALNOTIA.ConversationAdapter
Imports M4ComponentsView.VoiceAdapter
Imports M4View.Messaging

Namespace VoiceAdapter

  Partial Public Class RemotePhoneDialog
    Implements INotifyPropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _View As VoiceAdapterView

    Public Sub New(phoneSystem As PhoneTestSystem)
      MyBase.New()
      InitializeComponent()

      Me.phoneSystem = phoneSystem
      _View = New VoiceAdapterView("6543210")

      ' Binding to the dialog itself lets the XAML reach both the view state, through the View
      ' property, and the dialog's own members.
      Me.DataContext = Me
    End Sub

#Region "Override window close"

    ''' <summary>
    ''' Cancelling the close and hiding keeps this instance and its WithEvents subscription alive,
    ''' so call events still reach the view and the window can be shown again with its state intact.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
      If e Is Nothing Then Throw New ArgumentNullException("e")

      e.Cancel = True
      Me.Hide()
    End Sub

#End Region

    Public ReadOnly Property View As VoiceAdapterView
      Get
        Return _View
      End Get
    End Property

    ''' <summary>
    ''' Because this is WithEvents, assigning it in the constructor hooks up every Handles clause
    ''' below.
    ''' </summary>
    Private WithEvents phoneSystem As PhoneTestSystem

#Region "Calls"

    Private Sub OnDial(sender As Object, e As System.Windows.RoutedEventArgs)
      ' With no target number, nothing is dialled; the flag is set instead so the view can show
      ' its message.
      If View.NumberToCall = "" Then
        View.ShowNoNumberMessage = True
      Else
        Call phoneSystem.DialRemote(View.PhoneNumber,
                                    View.NumberToCall).ToString(M4App.InvariantCulture)
      End If
    End Sub


    Private Sub OnPickUp(sender As Object, e As System.Windows.RoutedEventArgs)
      ' Only a selected call in the Incoming state can be answered. The view stores the ID as a
      ' string, and CInt turns it back into the integer the phone system expects.
      If View.SelectedVoiceCall IsNot Nothing AndAlso
         View.SelectedVoiceCall.CallState = CallState.Incoming Then
        Dim callID As String = View.SelectedVoiceCall.CallID
        phoneSystem.PickUpRemote(CInt(callID))
      Else
        MessageView.Show("No incoming call selected.")
      End If
    End Sub

    Private Sub OnHangUp(sender As Object, e As System.Windows.RoutedEventArgs)
      ' Any call not yet Cleared can be hung up, including one still ringing.
      If View.SelectedVoiceCall IsNot Nothing AndAlso
         View.SelectedVoiceCall.CallState <> CallState.Cleared Then
        Dim callID As String = View.SelectedVoiceCall.CallID
        phoneSystem.Clear(CInt(callID))
      Else
        MessageView.Show("No active call selected.")
      End If
    End Sub

#End Region

#Region "Event handlers of the phone system"

    ''' <summary>
    ''' For example, ID 42 reaches the view as "42", which is the same string that CInt later parses
    ''' back.
    ''' </summary>
    Private Sub OnIncoming(callID As Integer, callingNumber As String, calledNumber As String) Handles phoneSystem.Outgoing
      Call View.OnIncoming(callID.ToString(M4App.InvariantCulture), callingNumber, calledNumber)
    End Sub

    Private Sub OnOutgoing(callID As Integer, callingNumber As String, calledNumber As String) Handles phoneSystem.Incoming
      Call View.OnOutgoing(callID.ToString(M4App.InvariantCulture), callingNumber, calledNumber)
    End Sub

    ''' <summary>
    ''' If the view does not know the call, a CallNotFoundException is shown as a warning, and any
    ''' other failure is shown with its exception. Neither escapes back into the phone system.
    ''' </summary>
    Private Sub OnEstablished(callID As Integer) Handles phoneSystem.Established
      Try
        Call View.OnEstablished(callID.ToString(M4App.InvariantCulture))
      Catch ex As CallNotFoundException
        MessageView.Show("Establishing: No call found. CallID: " & callID, MessageSeverity.Warning)
      Catch ex As Exception
        MessageView.Show("Establishing call failed. CallID: " & callID, ex)
      End Try
    End Sub

    Private Sub OnPhoneCleared(callID As Integer) Handles phoneSystem.Cleared
      Try
        Call View.OnCleared(callID.ToString(M4App.InvariantCulture), False)
      Catch ex As CallNotFoundException
        MessageView.Show("Clearing: No call found. CallID: " & callID, MessageSeverity.Warning)
      Catch ex As Exception
        MessageView.Show("Clearing call failed. CallID: " & callID, ex)
      End Try
    End Sub

#End Region

  End Class

End Namespace
