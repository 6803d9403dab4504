' Models telephone calls as objects that raise change notifications, and provides a simulated
' switch for exercising them. VoiceCall holds a call's identifiers, numbers and state. Its
' CallState setter is the only place the three timestamps are written, and the Has* flags are read
' from those timestamps. PhoneTestSystem keeps simulated calls by integer ID in a dictionary and
' moves each one from outgoing or incoming, to established, to cleared. It reports each step
' through an event raised after the dictionary has been updated. Conversation and Message are
' plain holders that raise no notifications.
Imports GALNOTIA.ApplicationModel
Imports System.Drawing
Imports GALNOTIA.ApplicationForm.ColumnUIConfig.FilterParameters

Namespace ConversationAdapter

    ''' <summary>
    ''' Groups a phone number, an EmployModel row and a call ID as three public fields, with no
    ''' checking of any of them.
    ''' </summary>
    Public Class EmployCallData
        Public Number As String
        Public EmployRow As EmployModel.EmployRow
        Public CallID As String
    End Class
    ''' <summary>
    ''' Each setter stores its value and then raises a notification with the property's own name.
    ''' The read-only date and Has* properties change only as a side effect of setting CallState.
    ''' </summary>
    Public Class VoiceCall
        Inherits DataObject

        Private _CallID As String
        Private _Bound As BoundType

        Private _EmployCallData As EmployCallData

        Private _CallState As CallState
        ''' <summary>
        ''' Records whether CallState has ever been assigned, so the first assignment takes effect
        ''' even when it equals the enum default that _CallState already holds.
        ''' </summary>
        Private _CallStateSet As Boolean
        ''' <summary>
        ''' Holds the state replaced by the latest effective change. Before the first change it is
        ''' the enum's default value.
        ''' </summary>
        Private _PreviousCallState As CallState
        Public Property CallID As String
            Set(value As String)
                _CallID = value
                RaisePropertyChanged("CallID")
            End Set
            Get
                Return _CallID
            End Get
        End Property

        Public Property Bound As BoundType
            Set(value As BoundType)
                _Bound = value
                RaisePropertyChanged("Bound")
            End Set
            Get
                Return _Bound
            End Get
        End Property

        Public Property EmployCallData As EmployCallData
            Set(value As EmployCallData)
                _EmployCallData = value
                RaisePropertyChanged("EmployCallData")
            End Set
            Get
                Return _EmployCallData
            End Get
        End Property

        Public Property CallState As CallState
            Set(value As CallState)
                ' After the first assignment, repeating the current state does nothing: no
                ' timestamp is refreshed and no event is raised. For example, setting Established
                ' twice keeps the first time. Going from Established to another state and back to
                ' Established overwrites EstablishDate.
                If _CallState <> value OrElse Not _CallStateSet Then
                    _CallStateSet = True
                    ' The old state must be captured before _CallState is overwritten, otherwise
                    ' PreviousCallState would equal the new state.
                    _PreviousCallState = _CallState
                    _CallState = value
                    ' Each timestamp is written to its field directly, and its date and Has*
                    ' properties are then notified by name. Any other state changes no date.
                    Select Case _CallState
                        Case CallState.Incoming, CallState.Outgoing
                            _DeliveryDate = Now
                            RaisePropertyChanged("DeliveryDate")
                            RaisePropertyChanged("HasDelivered")
                        Case CallState.Established
                            _EstablishDate = Now
                            RaisePropertyChanged("EstablishDate")
                            RaisePropertyChanged("HasEstablished")
                        Case CallState.Cleared
                            _ClearDate = Now
                            RaisePropertyChanged("ClearDate")
                            RaisePropertyChanged("HasCleared")
                    End Select
                    RaisePropertyChanged("CallState")
                    RaisePropertyChanged("PreviousCallState")
                End If

            End Set
            Get
                Return _CallState
            End Get
        End Property
        Public ReadOnly Property PreviousCallState As CallState
            Get
                Return _PreviousCallState
            End Get
        End Property
        Private _CallingNumber As String

        Public Property CallingNumber As String
            Set(value As String)
                _CallingNumber = value
                RaisePropertyChanged("CallingNumber")
            End Set
            Get
                Return _CallingNumber
            End Get
        End Property

        Private _CalledNumber As String

        Public Property CalledNumber As String
            Set(value As String)
                _CalledNumber = value
                RaisePropertyChanged("CalledNumber")
            End Set
            Get
                Return _CalledNumber
            End Get
        End Property

        ''' <summary>
        ''' Each stays Nothing until its matching state is first entered and is never reset. Once
        ''' set, the matching Has* flag stays True for the life of the object.
        ''' </summary>
        Private _DeliveryDate As Nullable(Of Date)
        Private _EstablishDate As Nullable(Of Date)
        Private _ClearDate As Nullable(Of Date)

        Public ReadOnly Property DeliveryDate As Nullable(Of Date)
            Get
                Return _DeliveryDate
            End Get
        End Property

        Public ReadOnly Property EstablishDate As Nullable(Of Date)
            Get
                Return _EstablishDate
            End Get
        End Property

        Public ReadOnly Property ClearDate As Nullable(Of Date)
            Get
                Return _ClearDate
            End Get
        End Property

        ''' <summary>
        ''' True exactly when DeliveryDate has a value, which happens once the call has entered
        ''' Incoming or Outgoing.
        ''' </summary>
        Public ReadOnly Property HasDelivered As Boolean
            Get
                If Me.DeliveryDate.HasValue Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property HasEstablished As Boolean
            Get
                If Me.EstablishDate.HasValue Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property HasCleared As Boolean
            Get
                If Me.ClearDate.HasValue Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds only a flag, and unlike VoiceCall its setter raises no notification.
    ''' </summary>
    Public Class Conversation
        Private _IsVoiceCall As Boolean
        Public Property IsVoiceCall As Boolean
            Set(value As Boolean)
                _IsVoiceCall = value
            End Set
            Get
                Return _IsVoiceCall
            End Get
        End Property
    End Class

    Public Class Message
        Private _Text As String
        Public Property Text As String
            Set(value As String)
                _Text = value
            End Set
            Get
                Return _Text
            End Get
        End Property

        Private _Images As List(Of Bitmap)
        Public Property Images As List(Of Bitmap)
            Set(value As List(Of Bitmap))
                _Images = value
            End Set
            Get
                Return _Images
            End Get
        End Property

        ''' <summary>
        ''' Attachments are themselves Messages, so messages can nest to any depth. Both lists stay
        ''' Nothing until they are assigned.
        ''' </summary>
        Private _Attachments As List(Of Message)
        Public Property Attachments As List(Of Message)
            Set(value As List(Of Message))
                _Attachments = value
            End Set
            Get
                Return _Attachments
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Simulates a switch in memory: Dial and DialRemote create calls, PickUp and PickUpRemote
    ''' answer them, and Clear ends them. A call made by Dial can only be answered by PickUpRemote,
    ''' and a call made by DialRemote only by PickUp.
    ''' </summary>
    Public Class PhoneTestSystem

        ''' <summary>
        ''' Events are raised synchronously inside the methods after the dictionary changes. A
        ''' handler therefore sees the new state and can, for example, call PickUp with the ID it
        ''' receives from Incoming before DialRemote returns.
        ''' </summary>
        Public Delegate Sub OutgoingEventHandler(callID As Integer, callingNumber As String, calledNumber As String)
        Public Event Outgoing As OutgoingEventHandler
        Public Delegate Sub IncomingEventHandler(callID As Integer, callingNumber As String, calledNumber As String)
        Public Event Incoming As IncomingEventHandler
        Public Delegate Sub EstablishedEventHandler(callID As Integer)
        Public Event Established As EstablishedEventHandler
        Public Delegate Sub ClearedEventHandler(callID As Integer)
        Public Event Cleared As ClearedEventHandler

        ''' <summary>
        ''' Maps each live call ID to its current state. Clear removes a call's entry rather than
        ''' storing Cleared.
        ''' </summary>
        Private calls As New Dictionary(Of Integer, CallState)

        Function Dial(callingNumber As String, calledNumber As String) As Integer
            ' IDs come from lastCallID, which DialRemote also uses, so IDs are unique across both
            ' directions. Because the counter starts at 0, the first call gets 1 and the next gets
            ' 2.
            Dim callID As Integer = lastCallID + 1
            lastCallID = callID
            calls.Add(callID, CallState.Outgoing)
            RaiseEvent Outgoing(callID, callingNumber, calledNumber)
            Return callID
        End Function
        ''' <summary>
        ''' The last issued call ID. It is 0 until the first Dial or DialRemote.
        ''' </summary>
        Private lastCallID As Integer
        Sub PickUp(callID As Integer)
            If Not calls.ContainsKey(callID) Then
                Throw New Exception("PickUp: Call not found.")
            End If
            ' Only an incoming call can be picked up here; an outgoing or already established call
            ' throws.
            If calls(callID) <> CallState.Incoming Then
                Throw New Exception("Picking up while call state is not incoming.")
            End If
            calls(callID) = CallState.Established
            RaiseEvent Established(callID)

        End Sub
        Sub Clear(callID As Integer)
            If Not calls.ContainsKey(callID) Then
                Throw New Exception("Clear: Call not found.")
            End If
            If calls(callID) = CallState.Cleared Then
                Throw New Exception("Clearing while call state is cleared.")
            End If
            ' A call can be cleared from Outgoing, Incoming or Established. Because the entry is
            ' removed, a second Clear on the same ID fails the not-found check.
            calls.Remove(callID)
            RaiseEvent Cleared(callID)
        End Sub
        Function DialRemote(callingNumber As String, calledNumber As String) As Integer
            Dim callID As Integer = lastCallID + 1
            lastCallID = callID
            calls.Add(callID, CallState.Incoming)
            RaiseEvent Incoming(callID, callingNumber, calledNumber)
            Return callID

        End Function
        Sub PickUpRemote(callID As Integer)
            If Not calls.ContainsKey(callID) Then
                Throw New Exception("PickUpRemote: Call not found.")
            End If
            ' The mirror of PickUp: the remote side may only answer a call that was created by
            ' Dial.
            If calls(callID) <> CallState.Outgoing Then
                Throw New Exception("PickUpRemote: Call state is not outgoing.")
            End If
            calls(callID) = CallState.Established
            RaiseEvent Established(callID)
        End Sub


    End Class

End Namespace
