' Connects a WPF control to a PhoneTestSystem and exposes it through the IVoiceAdapter interface.
' Buttons and menu items in the UI call into the phone system to dial, pick up, hang up or open
' dialogs. The phone system then raises events, and the handlers below receive them. Each handler
' converts the integer call ID to an invariant-culture string, updates the VoiceAdapterView, and
' raises the matching NewCall, CallStateChanged or CallCleared event with the VoiceCall the view
' returns. Every handler catches its exceptions and shows them in a MessageView instead of letting
' them propagate.
Imports System.Windows
Imports System.Windows.Controls
Imports GALNOTIA.ConversationAdapter
Imports GALNOTIA.M4App
Imports M4View.Messaging
Namespace VoiceAdapter
Public Class VoiceTestAdapter
    Inherits M4LibWpf.Components.ComponentControl
    Implements IVoiceAdapter

#Region "Events"
    Public Event NewCall([call] As VoiceCall) Implements IVoiceAdapter.NewCall
    Public Event CallStateChanged([call] As VoiceCall) Implements IVoiceAdapter.CallStateChanged
    Public Event CallCleared([call] As VoiceCall) Implements IVoiceAdapter.CallCleared
#End Region


#Region "Fields"
    Private _View As M4ComponentsView.VoiceAdapter.VoiceAdapterView

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this instance's Incoming, Outgoing,
    ''' Established and Cleared events. Field initializers run in declaration order, so phoneSystem
    ''' already exists when it is passed to the remote dialog on the next line, and both share one
    ''' instance.
    ''' </summary>
    Private WithEvents phoneSystem As New PhoneTestSystem
    Private remotePhoneDialog As New RemotePhoneDialog(phoneSystem)
#End Region


#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' The view is assigned before DataContext is set, so bindings that go through the View
        ' property find it non-null.
        _View = New M4ComponentsView.VoiceAdapter.VoiceAdapterView("0123456")

        ' Finally, assign the viewmodel to this components DataContext
        ' This automatically sets the DataContext for all child controls of
        ' this control
        DataContext = Me
    End Sub

#End Region


#Region "Properties"
    Public ReadOnly Property View As M4ComponentsView.VoiceAdapter.VoiceAdapterView
        Get
            Return _View
        End Get
    End Property
#End Region

#Region "Event methods"

#Region "User Interface"
    Private Sub OnDial(sender As Object, e As RoutedEventArgs)
        Try
            MakeCall(View.NumberToCall)
        Catch ex As Exception
            MessageView.Show("Dial failed:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnPickUp(sender As Object, e As RoutedEventArgs)
        Try
            ' Only a selected call in the Incoming state can be picked up. CallID is stored as a
            ' string and turned back into an integer with CInt; a non-numeric ID throws and is
            ' reported by the catch below.
            If View.SelectedVoiceCall IsNot Nothing AndAlso
               View.SelectedVoiceCall.CallState = CallState.Incoming Then
                phoneSystem.PickUp(CInt(View.SelectedVoiceCall.CallID))
            Else
                MessageView.Show("No incoming call selected.")
            End If
        Catch ex As Exception
            MessageView.Show("Pick up failed:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnHangUp(sender As Object, e As RoutedEventArgs)
        Try
            ' Any selected call that is not yet Cleared can be hung up, whether incoming, outgoing
            ' or established.
            If View.SelectedVoiceCall IsNot Nothing AndAlso
                View.SelectedVoiceCall.CallState <> CallState.Cleared Then
                phoneSystem.Clear(CInt(View.SelectedVoiceCall.CallID))
            Else
                MessageView.Show("No active call selected.")
            End If
        Catch ex As Exception
            MessageView.Show("Hang up failed:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub


    Private Sub OnShowRemote(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Try
            remotePhoneDialog.Show()
        Catch ex As Exception
            MessageView.Show("Show remote failed:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnShowCallData(sender As Object, e As RoutedEventArgs)
        Try
            Dim item As MenuItem
            ' Call data is shown only when the sender is a MenuItem whose Tag holds a VoiceCall;
            ' in any other case the handler returns without a message.
            If TypeOf sender Is MenuItem Then
                item = CType(sender, MenuItem)
            Else
                Exit Sub
            End If

            Dim [call] As VoiceCall
            If TypeOf item.Tag Is VoiceCall Then
                [call] = CType(item.Tag, VoiceCall)
            Else
                Exit Sub
            End If

            Dim dialog As New VoiceCallDialog([call])
            dialog.Show()
        Catch ex As Exception
            MessageView.Show("Show call data failed:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Phone system"
    Private Sub OnIncoming(callID As Integer,
                           callingNumber As String,
                           calledNumber As String) Handles phoneSystem.Incoming
        Try
            ' Call IDs are formatted with InvariantCulture so the strings match the keys stored by
            ' MakeCall and parse back with CInt in OnPickUp and OnHangUp.
            Dim [call] As VoiceCall = View.OnIncoming(callID.ToString(InvariantCulture), callingNumber, calledNumber)
            RaiseEvent NewCall([call])
        Catch ex As Exception
            MessageView.Show("Exception in VoiceTestAdapter.OnIncoming:" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnOutgoing(callID As Integer,
                           callingNumber As String,
                           calledNumber As String) Handles phoneSystem.Outgoing
        Try
            Dim [call] As VoiceCall = View.OnOutgoing(callID.ToString(InvariantCulture), callingNumber, calledNumber)
            RaiseEvent NewCall([call])
        Catch ex As Exception
            MessageView.Show("Exception in VoiceTestAdapter.OnOutgoing. CallID: " & callID & ":" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnEstablished(callID As Integer) Handles phoneSystem.Established
        Try
            Dim [call] As VoiceCall = View.OnEstablished(callID.ToString(InvariantCulture))
            RaiseEvent CallStateChanged([call])

        Catch ex As M4ComponentsView.VoiceAdapter.CallNotFoundException
            MessageView.Show("Establishing: No call found. CallID: " & callID, MessageSeverity.Warning)

        Catch ex As Exception
            MessageView.Show("Exception in VoiceTestAdapter.OnEstablished. CallID: " & callID & ":" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub

    Private Sub OnCleared(callID As Integer) Handles phoneSystem.Cleared
        Try
            ' As with the other phone events, CallCleared is raised only after the view has
            ' handled the clear and returned the call.
            Dim [call] As VoiceCall = View.OnCleared(callID.ToString(InvariantCulture), True)
            RaiseEvent CallCleared([call])

        Catch ex As M4ComponentsView.VoiceAdapter.CallNotFoundException
            MessageView.Show("Clearing: No call found. CallID: " & callID, MessageSeverity.Warning)

        Catch ex As Exception
            MessageView.Show("Exception in VoiceTestAdapter.OnPhoneCleared. CallID: " & callID & ":" & vbCrLf &
                             ex.Message, ex)
        End Try
    End Sub
#End Region

#End Region

#Region "Interface method implementations"

    ''' <summary>
    ''' Entry point for other components. Unlike the UI dial, it writes the ID returned by Dial back
    ''' into callData and stores callData in View.EmployCallData under that ID.
    ''' </summary>
    Public Sub MakeCall(callData As EmployCallData) Implements IVoiceAdapter.MakeCall
        If callData Is Nothing Then
            Throw New ArgumentNullException(NameOf(callData))
        End If

        View.NumberToCall = ExtractNumber(callData.Number)

        ' When the number yields no digits, no call is dialed; instead ShowNoNumberMessage is set
        ' on the view.
        If View.NumberToCall <> "" Then
            callData.CallID = phoneSystem.Dial(View.PhoneNumber, View.NumberToCall).ToString(InvariantCulture)
            View.EmployCallData.Add(callData.CallID, callData)
        Else
            View.ShowNoNumberMessage = True

        End If
    End Sub


    ''' <summary>
    ''' Used by the Dial button; it records no call data and ignores the returned call ID.
    ''' </summary>
    Private Sub MakeCall(calledNumber As String)
        View.NumberToCall = ExtractNumber(calledNumber)

        If View.NumberToCall <> "" Then
            phoneSystem.Dial(View.PhoneNumber, View.NumberToCall)
        Else
            View.ShowNoNumberMessage = True
        End If
    End Sub


    ''' <summary>
    ''' Returns only the digits of the number, with each plus sign first turned into 00. For
    ''' example, "+49 (30) 123" becomes "0049 (30) 123" and then "004930123". Nothing or an empty
    ''' string returns an empty string.
    ''' </summary>
    Private Function ExtractNumber(number As String) As String
        Dim _
            chars As New Generic.List(Of Char)

        If number Is Nothing OrElse
           number = "" Then
            Return ""
        End If

        number = number.Replace("+", "00")

        For Each letter As Char In number
            ' Char.IsNumber also accepts Unicode numeric characters other than 0 through 9, and
            ' those are kept.
            If Char.IsNumber(letter) Then
                chars.Add(letter)
            End If
        Next

        Return New String(chars.ToArray)
    End Function

#End Region

End Class
End Namespace
