' Abstracts clipboard access as setting and getting plain text.
Namespace Common

    Public Interface IClipboard
        Sub SetText(ByVal text As String)

        Function GetText() As String
    End Interface
End Namespace
