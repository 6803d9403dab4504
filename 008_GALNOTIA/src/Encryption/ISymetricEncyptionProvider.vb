' Shared-key string encryption: GetKeyString and GetIVString supply key and IV text, and Encrypt
' and Decrypt each come with or without an explicit iv.
Namespace Encryption
    Public Interface ISymetricEncyptionProvider
        Function GetKeyString() As String

        Function GetIVString() As String

        Function Encrypt(input As String, key As String) As String

        Function Encrypt(input As String, key As String, iv As String) As String

        Function Decrypt(input As String, key As String) As String

        Function Decrypt(input As String, key As String, iv As String) As String
    End Interface
End Namespace
