' Voice call component: MakeCall starts a call from EmployCallData, and NewCall, CallStateChanged
' and CallCleared report each VoiceCall to listeners.
Imports GALNOTIA.EmployModel

Namespace ConversationAdapter
    Public Interface IVoiceAdapter
        Inherits ApplicationModel.IComponent

        Event NewCall(voiceCall As VoiceCall)
        Event CallStateChanged(voiceCall As VoiceCall)
        Event CallCleared(voiceCall As VoiceCall)

        Sub MakeCall(callData As EmployCallData)

    End Interface

    ''' <summary>
    ''' Numbered from 1, so 0 matches no direction.
    ''' </summary>
    Public Enum BoundType
        Inbound = 1
        Outbound = 2
        Dialer = 3
    End Enum

    Public Enum CallState
        Incoming
        Outgoing
        Established
        Cleared
    End Enum

End Namespace
