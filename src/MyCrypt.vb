Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Encrypts the saved database password. Encrypt uses the key that the readers hand to Decrypt,
''' so the two round-trip.
''' </summary>
Public Class MyCrypt
    ''' <summary>
    ''' The key is the 16-byte MD5 hash of the key text's UTF-8 bytes. TripleDES accepts that
    ''' length, so key text of any length works, and Encrypt and Decrypt must hash the same text to
    ''' round-trip.
    ''' </summary>
    Private Const CryptKey As String = "CRYPT_KEY_PLACEHOLDER"

    Private Function NewCipher(ByVal Key As String) As TripleDESCryptoServiceProvider
        Dim des As New TripleDESCryptoServiceProvider
        Using md5 As New MD5CryptoServiceProvider
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(Key))
        End Using
        ' ECB takes no IV, so only the key has to be known, besides the Base64 text, for Decrypt
        ' to reverse it.
        des.Mode = CipherMode.ECB
        Return des
    End Function

    Public Function Encrypt(ByVal Text As String) As String
        Dim data() As Byte = Encoding.UTF8.GetBytes(Text)
        Using des As TripleDESCryptoServiceProvider = NewCipher(CryptKey)
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal Text As String, ByVal Key As String) As String
        ' Text that is not Base64 throws FormatException here, before any decryption starts.
        Dim data() As Byte = Convert.FromBase64String(Text)
        Using des As TripleDESCryptoServiceProvider = NewCipher(Key)
            Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Class
