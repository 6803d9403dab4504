' Key pair roles EncryptAndSign or DecryptAndAuthenticate; EncryptAndSign is zero.
Namespace Encryption
    Public Enum KeyPairType
        EncryptAndSign
        DecryptAndAuthenticate
    End Enum
End Namespace
