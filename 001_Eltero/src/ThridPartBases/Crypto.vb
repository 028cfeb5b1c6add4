Imports System.Security.Cryptography
Imports System.Text

Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Hashes and signatures of UTF-8 text, as the exchanges ask for them.
''' </summary>
Public Class Crypto

    ''' <summary>
    ''' Base64 of the HMAC-SHA256 (the OKX signature).
    ''' </summary>
    Public Shared Function HMACSHA256(text As String, key As String) As String
        Using hm As New System.Security.Cryptography.HMACSHA256(Encoding.UTF8.GetBytes(key))
            Return Convert.ToBase64String(hm.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    ''' <summary>
    ''' Lower-case hex of the HMAC-SHA256 (the Binance signature).
    ''' </summary>
    Public Shared Function HMACSHA256Ture(text As String, key As String) As String
        Using hm As New System.Security.Cryptography.HMACSHA256(Encoding.UTF8.GetBytes(key))
            Return ToHex(hm.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    Public Shared Function SHA512(text As String) As String
        Using sh As System.Security.Cryptography.SHA512 = System.Security.Cryptography.SHA512.Create()
            Return ToHex(sh.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    Public Shared Function HMACSHA512(text As String, key As String) As String
        Using hm As New System.Security.Cryptography.HMACSHA512(Encoding.UTF8.GetBytes(key))
            Return ToHex(hm.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    Private Shared Function ToHex(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "").ToLower()
    End Function

End Class
End Namespace
