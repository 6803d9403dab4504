' SHA hash variants SHA1 through SHA512; SHA1 is the zero default.
Namespace Encryption
    Public Enum SHAProviderType
        SHA1
        SHA256
        SHA384
        SHA512
    End Enum
End Namespace
