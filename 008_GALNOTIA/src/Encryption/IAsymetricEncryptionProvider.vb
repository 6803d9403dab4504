' Public and private key operations, each overloaded for String and Byte() input. Encrypt and
' Verify take the public key, while Decrypt and Sign take the private one. GetKeyPair supplies the
' pair, and Verify returns a Boolean for whether the signature matches the input.
Namespace Encryption
    Public Interface IAsymetricEncryptionProvider
        Function GetKeyPair() As KeyPair
        Function Encrypt(input As String, publicKey As String) As String
        Function Encrypt(input As Byte(), publicKey As String) As Byte()
        Function Decrypt(input As String, privateKey As String) As String
        Function Decrypt(input As Byte(), privateKey As String) As Byte()
        Function Sign(input As String, privateKey As String) As String
        Function Sign(input As Byte(), privateKey As String) As Byte()
        Function Verify(input As String, publicKey As String, signature As String) As Boolean
        Function Verify(input As Byte(), publicKey As String, signature As Byte()) As Boolean
    End Interface
End Namespace
