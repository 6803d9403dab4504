Imports GALNOTIA.ConversationAdapter

Namespace VoiceAdapter

    ''' <summary>An event named a call that the view does not hold.</summary>
    Public Class CallNotFoundException
        Inherits GALNOTIA.Exceptions.StandardException

        Public Sub New(callID As String)
            MyBase.New("Call not found. CallID: " & callID)
        End Sub

    End Class

    ''' <summary>
    ''' The calls of one phone line, kept up to date from the phone's events. A call is linked to
    ''' the record whose call data is registered under its ID; an incoming call from a number that
    ''' a record's phone search field holds is linked to that record. Cleared calls can be written
    ''' to the voice call table.
    ''' </summary>
    Public Class VoiceAdapterView
        Inherits DataObject

        Public Sub New(phoneNumber As String)
            Me.PhoneNumber = phoneNumber
        End Sub

        ''' <summary>The number of this line.</summary>
        Public ReadOnly Property PhoneNumber As String

        Private _NumberToCall As String
        Public Property NumberToCall As String
            Get
                Return _NumberToCall
            End Get
            Set(value As String)
                _NumberToCall = value
                RaisePropertyChanged("NumberToCall")
                ShowNoNumberMessage = False
            End Set
        End Property

        Private _ShowNoNumberMessage As Boolean
        ''' <summary>Set when a call was asked for without a number; a new number clears it.</summary>
        Public Property ShowNoNumberMessage As Boolean
            Get
                Return _ShowNoNumberMessage
            End Get
            Set(value As Boolean)
                _ShowNoNumberMessage = value
                RaisePropertyChanged("ShowNoNumberMessage")
            End Set
        End Property

        Private _SelectedVoiceCall As VoiceCall
        Public Property SelectedVoiceCall As VoiceCall
            Get
                Return _SelectedVoiceCall
            End Get
            Set(value As VoiceCall)
                _SelectedVoiceCall = value
                RaisePropertyChanged("SelectedVoiceCall")
            End Set
        End Property

        Public ReadOnly Property VoiceCalls As New ObservableCollection(Of VoiceCall)

        ''' <summary>The record data of calls by call ID, until the call is cleared.</summary>
        Public ReadOnly Property EmployCallData As New Dictionary(Of String, ConversationAdapter.EmployCallData)

        Public Function OnIncoming(callID As String, callingNumber As String, calledNumber As String) As VoiceCall
            Dim voiceCall = AddCall(callID, BoundType.Inbound, CallState.Incoming, callingNumber, calledNumber)
            If Not EmployCallData.ContainsKey(callID) Then
                Dim callData = FindCaller(callingNumber)
                If callData IsNot Nothing Then EmployCallData.Add(callID, callData)
            End If
            LinkCall(voiceCall)
            Return voiceCall
        End Function

        Public Function OnOutgoing(callID As String, callingNumber As String, calledNumber As String) As VoiceCall
            Dim voiceCall = AddCall(callID, BoundType.Outbound, CallState.Outgoing, callingNumber, calledNumber)
            LinkCall(voiceCall)
            Return voiceCall
        End Function

        Public Function OnEstablished(callID As String) As VoiceCall
            Dim voiceCall = GetCall(callID)
            voiceCall.CallState = CallState.Established
            LinkCall(voiceCall)
            Return voiceCall
        End Function

        ''' <summary>The call stays in the list; with writeCall it is written to the voice call table.</summary>
        Public Function OnCleared(callID As String, writeCall As Boolean) As VoiceCall
            Dim voiceCall = GetCall(callID)
            voiceCall.CallState = CallState.Cleared
            LinkCall(voiceCall)
            If writeCall Then VoiceDataAdapter.WriteVoiceCall(voiceCall)
            EmployCallData.Remove(callID)
            Return voiceCall
        End Function

        Private Function AddCall(callID As String, bound As BoundType, state As CallState, callingNumber As String, calledNumber As String) As VoiceCall
            Dim voiceCall As New VoiceCall With {
                .CallID = callID,
                .Bound = bound,
                .CallingNumber = callingNumber,
                .CalledNumber = calledNumber}
            voiceCall.CallState = state
            VoiceCalls.Add(voiceCall)
            SelectedVoiceCall = voiceCall
            Return voiceCall
        End Function

        Private Function GetCall(callID As String) As VoiceCall
            Dim voiceCall = VoiceCalls.FirstOrDefault(Function(item) item.CallID = callID)
            If voiceCall Is Nothing Then Throw New CallNotFoundException(callID)
            Return voiceCall
        End Function

        Private Sub LinkCall(voiceCall As VoiceCall)
            Dim callData As ConversationAdapter.EmployCallData = Nothing
            If EmployCallData.TryGetValue(voiceCall.CallID, callData) Then voiceCall.EmployCallData = callData
        End Sub

        ''' <summary>
        ''' Searches each access model node of the client model on its phone search fields and
        ''' returns the first record holding the number, or Nothing.
        ''' </summary>
        Private Shared Function FindCaller(number As String) As ConversationAdapter.EmployCallData
            If number = "" OrElse M4App.ClientAppModel Is Nothing Then Return Nothing
            For Each node In M4App.ClientAppModel.AccessModel.AccessModelNodes
                For Each field In node.Fields.Where(Function(item) item.IsPhoneSearchNumber)
                    Dim parameters As New SearchParameterFields From {
                        New SearchParameterField(node) With {.ParameterDataField = field.DataField, .ParameterValue = number}}
                    Dim search As New Search(node, parameters)
                    EmployElements.SearchView.GetSearchReader(node).ReadSearchResult(search)
                    If search.Result.Rows.Count <> 0 Then
                        Dim M4ID = node.DataNode.DBAdapter.ConvertToGuid(search.Result.Rows(0)("M4ID"))
                        Return New ConversationAdapter.EmployCallData With {.Number = number, .EmployRow = New EmployRow(node, M4ID)}
                    End If
                Next
            Next
            Return Nothing
        End Function

    End Class

End Namespace
