Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
    ''' <summary>
    ''' SHA hash of a text, keyed (HMAC) when a key is given, as an upper-case hex string.
    ''' </summary>
    Public Class SHAHashProvider

        Private ReadOnly key As String

        Public Sub New()
        End Sub

        Public Sub New(key As String)
            Me.key = key
        End Sub

        Public Function GetHash(text As String) As String
            Return GetHash(text, SHAProviderType.SHA256)
        End Function

        Public Function GetHash(text As String, type As SHAProviderType) As String
            ' Nothing is hashed like the empty string.
            Dim data = Encoding.UTF8.GetBytes(If(text, ""))
            Dim algorithm As HashAlgorithm
            ' Only the parameterless constructor leaves key as Nothing, which selects a plain
            ' hash; a key selects the HMAC variant. Any type not listed falls back to SHA-256.
            If key Is Nothing Then
                Select Case type
                    Case SHAProviderType.SHA1 : algorithm = SHA1.Create()
                    Case SHAProviderType.SHA384 : algorithm = SHA384.Create()
                    Case SHAProviderType.SHA512 : algorithm = SHA512.Create()
                    Case Else : algorithm = SHA256.Create()
                End Select
            Else
                Dim keyBytes = Encoding.UTF8.GetBytes(key)
                Select Case type
                    Case SHAProviderType.SHA1 : algorithm = New HMACSHA1(keyBytes)
                    Case SHAProviderType.SHA384 : algorithm = New HMACSHA384(keyBytes)
                    Case SHAProviderType.SHA512 : algorithm = New HMACSHA512(keyBytes)
                    Case Else : algorithm = New HMACSHA256(keyBytes)
                End Select
            End If
            Using algorithm
                ' BitConverter gives upper-case pairs such as "AB-CD"; removing the dashes leaves
                ' 64 hex characters for SHA-256.
                Return BitConverter.ToString(algorithm.ComputeHash(data)).Replace("-", "")
            End Using
        End Function

    End Class
End Namespace
