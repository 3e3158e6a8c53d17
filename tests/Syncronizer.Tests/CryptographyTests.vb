Imports System.Security.Cryptography
Imports Syncronizer.Cryptography

Public Class CryptographyTests

    <Fact>
    Public Sub StringRoundTripsAndWrongPasswordFails()
        Dim cipher As String = Encryptor.Encrypt("s3cret text", "pw1")
        Assert.NotEqual("s3cret text", cipher)
        Assert.Equal("s3cret text", Encryptor.Decrypt(cipher, "pw1"))
        Assert.Throws(Of CryptographicException)(Function() Encryptor.Decrypt(cipher, "other"))
    End Sub

End Class
