' Button sets a message can offer, from Ok alone to Yes/No/Cancel.
Namespace Messaging
    Public Enum MessageButtons
        Ok
        OkCancel
        YesNo
        YesNoCancel
    End Enum
End Namespace
