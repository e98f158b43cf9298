Imports System.Security.Cryptography
Imports System.IO
Public Class clsCrypto

    ''' <summary>
    ''' This fixed IV is shared by every call, so the same text and password always give the same
    ''' output.
    ''' </summary>
    Private IV() As Byte = EncodeString("abcdefgh")

    Public Function EncryptString(ByVal s As String, ByVal pass As String) As String
        ' Only the first 8 characters of pass form the DES key, so passwords that agree in those 8
        ' give the same result.
        Dim key() As Byte = EncodeString(Left(pass, 8))
        Dim param() As Byte = EncodeString(s)

        Dim OutputStream As MemoryStream = New MemoryStream
        'I use the DES algorithm
        Dim des As DESCryptoServiceProvider = New DESCryptoServiceProvider

        Dim encStream As CryptoStream = New CryptoStream(OutputStream, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
        encStream.Write(param, 0, param.Length)     'Crypt
        encStream.FlushFinalBlock()                 'We finished
        ' The cipher bytes come back through DecodeString, and DecryptString only recovers the
        ' text if EncodeString turns that string back into the same bytes.
        Return DecodeString(OutputStream.ToArray)   'Return the results
    End Function

    Public Function DecryptString(ByVal s As String, ByVal pass As String) As String
        Dim key() As Byte = EncodeString(Left(pass, 8))
        Dim param() As Byte = EncodeString(s)
        Dim OutputStream As MemoryStream = New MemoryStream
        Dim des As DESCryptoServiceProvider = New DESCryptoServiceProvider
        Dim encStream As CryptoStream = New CryptoStream(OutputStream, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
        encStream.Write(param, 0, param.Length)
        ' Bad padding, as from a wrong key, makes FlushFinalBlock throw a CryptographicException,
        ' which is not caught here.
        encStream.FlushFinalBlock()
        Return DecodeString(OutputStream.ToArray)
    End Function

End Class
