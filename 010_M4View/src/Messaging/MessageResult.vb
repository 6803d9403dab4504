' Answers returned from showing a message: Ok, Cancel, Yes or No.
Namespace Messaging
    Public Enum MessageResult
        Ok
        Cancel
        Yes
        No
    End Enum
End Namespace
