Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
    ''' <summary>
    ''' AES with a 256-bit key taken from the SHA-256 of the key text. Without an iv a random one
    ''' is made and stored in front of the encrypted bytes; the result is Base64.
    ''' </summary>
    Public Class AESServiceProvider
        Implements ISymetricEncyptionProvider

        Public Function GetKeyString() As String Implements ISymetricEncyptionProvider.GetKeyString
            ' This is a fresh random key on each call, encoded as Base64. Any key text works with
            ' Encrypt, because Transform hashes the text rather than decoding it.
            Using aes As Aes = Aes.Create()
                Return Convert.ToBase64String(aes.Key)
            End Using
        End Function

        Public Function GetIVString() As String Implements ISymetricEncyptionProvider.GetIVString
            ' This is a fresh random IV of one AES block (16 bytes), encoded as Base64.
            Using aes As Aes = Aes.Create()
                Return Convert.ToBase64String(aes.IV)
            End Using
        End Function

        Public Function Encrypt(input As String, key As String) As String Implements ISymetricEncyptionProvider.Encrypt
            Dim iv = Convert.FromBase64String(GetIVString())
            ' The output is the 16 IV bytes followed by the ciphertext. For example, "abc" is 3
            ' bytes, which pads to one 16-byte block, giving 32 bytes and 44 Base64 characters.
            Return Convert.ToBase64String(iv.Concat(Transform(Encoding.UTF8.GetBytes(input), key, iv, True)).ToArray())
        End Function

        Public Function Encrypt(input As String, key As String, iv As String) As String Implements ISymetricEncyptionProvider.Encrypt
            ' No IV is stored in the output, so only the three-argument Decrypt with the same iv
            ' can read it back.
            Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(input), key, Convert.FromBase64String(iv), True))
        End Function

        Public Function Decrypt(input As String, key As String) As String Implements ISymetricEncyptionProvider.Decrypt
            Dim data = Convert.FromBase64String(input)
            ' This expects the layout of the two-argument Encrypt: the first 16 bytes are the IV
            ' and the rest is ciphertext.
            Return Encoding.UTF8.GetString(Transform(data.Skip(16).ToArray(), key, data.Take(16).ToArray(), False))
        End Function

        Public Function Decrypt(input As String, key As String, iv As String) As String Implements ISymetricEncyptionProvider.Decrypt
            Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(input), key, Convert.FromBase64String(iv), False))
        End Function

        Private Shared Function Transform(data As Byte(), key As String, iv As Byte(), encrypt As Boolean) As Byte()
            Using aes As Aes = Aes.Create(), sha = SHA256.Create()
                ' SHA-256 always gives 32 bytes, so the cipher is AES-256 whatever the length of
                ' the key text.
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
                aes.IV = iv
                ' One method serves both directions; the mode and padding are the Aes defaults.
                Using transformer = If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
                    Return transformer.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function

    End Class

    ''' <summary>The public and private key of an asymmetric pair, as their XML strings.</summary>
    Public Class KeyPair
        Public Property PublicKey As String
        Public Property PrivateKey As String
    End Class
End Namespace
