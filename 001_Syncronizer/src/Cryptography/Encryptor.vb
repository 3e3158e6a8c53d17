' Provides symmetric encryption with Rijndael, as raw bytes with a given key and IV, or from a
' password. The password overloads derive the key and IV with Rfc2898DeriveBytes using the same
' fixed salt, so the same password always reproduces them. The string overloads add UTF-16
' encoding and Base64 text around the byte-level routines.
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO


Namespace Cryptography
Public Class Encryptor

    ''' <summary>
    ''' Key and IV lengths must be valid for Rijndael, otherwise setting them throws.
    ''' </summary>
    Public Shared Function Encrypt(ByVal inputData() As Byte, ByVal key() As Byte, ByVal IV() As Byte) As Byte()

        Using ms As New MemoryStream

            Dim provider As Rijndael = Rijndael.Create()
            provider.Key = key
            provider.IV = IV

            Dim cs As New CryptoStream(ms, provider.CreateEncryptor(), CryptoStreamMode.Write)
            cs.Write(inputData, 0, inputData.Length)

            ' Closing the CryptoStream flushes the final padded block into the MemoryStream.
            ' Without the Close, ToArray would miss the last block.
            cs.Close()

            Return ms.ToArray()

        End Using

    End Function

   
    Public Shared Function Encrypt(ByVal inputData As String, ByVal Password As String) As String

        Dim data() As Byte = UnicodeEncoding.Unicode.GetBytes(inputData)

        Dim mk As New Rfc2898DeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, _
                                                                &H0, &H0, &H0, &H0, _
                                                                &H0, &H0, &H0, &H0, _
                                                                &H0})

        ' The first 32 derived bytes become a 256-bit key and the next 16 become the IV. Decrypt
        ' must read them in the same order.
        Dim encryptedData() As Byte = Encrypt(data, mk.GetBytes(32), mk.GetBytes(16))

        ' Base64 makes the cipher bytes safe to store as text. Decrypt(String, String) reverses
        ' this.
        Return Convert.ToBase64String(encryptedData)

    End Function

    Public Shared Function Encrypt(ByVal inputData As Byte(), ByVal Password As String) As Byte()

        Dim mk As New Rfc2898DeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, _
                                                                &H0, &H0, &H0, &H0, _
                                                                &H0, &H0, &H0, &H0, _
                                                                &H0})

        Return Encrypt(inputData, mk.GetBytes(32), mk.GetBytes(16))

    End Function

    ''' <summary>
    ''' Output is complete only after the CryptoStream is closed, which strips the padding. A wrong
    ''' key usually fails here with a CryptographicException.
    ''' </summary>
    Public Shared Function Decrypt(ByVal inputData() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()

        Using ms As New MemoryStream

            Dim provider As Rijndael = Rijndael.Create()
            provider.Key = Key
            provider.IV = IV

            Using cs As New CryptoStream(ms, provider.CreateDecryptor(), CryptoStreamMode.Write)
                cs.Write(inputData, 0, inputData.Length)
                cs.Close()
            End Using


            Return ms.ToArray()

        End Using

    End Function

    Public Shared Function Decrypt(ByVal inputData As String, ByVal Password As String) As String

        Dim encryptedData() As Byte = Convert.FromBase64String(inputData)

        Dim mk As New Rfc2898DeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, _
                                                              &H0, &H0, &H0, &H0, _
                                                              &H0, &H0, &H0, &H0, _
                                                              &H0})

        Dim rawData() As Byte = Decrypt(encryptedData, mk.GetBytes(32), mk.GetBytes(16))

        ' The bytes are decoded as UTF-16, matching the encoding Encrypt(String, String) uses.
        Return UnicodeEncoding.Unicode.GetString(rawData)

    End Function


End Class
End Namespace
