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

    <Fact>
    Public Sub ByteFormsMatchTheStringFormAndRoundTrip()
        Dim plain As Byte() = Text.Encoding.Unicode.GetBytes("s3cret text")
        Dim cipher As Byte() = Encryptor.Encrypt(plain, "pw1")
        Assert.Equal(Convert.FromBase64String(Encryptor.Encrypt("s3cret text", "pw1")), cipher)
        Dim key As New Rfc2898DeriveBytes("pw1", New Byte(12) {})
        Assert.Equal(plain, Encryptor.Decrypt(cipher, key.GetBytes(32), key.GetBytes(16)))
    End Sub

End Class
