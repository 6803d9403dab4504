Public Class SmokeTest
    <Fact>
    Public Sub DBDefinitionPasswordRoundTrip()
        Dim provider As New Encryption.AESServiceProvider
        Dim cipher = provider.Encrypt("secret", "k")
        Assert.NotEqual("secret", cipher)
        Assert.Equal("secret", provider.Decrypt(cipher, "k"))
    End Sub
End Class
