Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Text.Json
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization

Public Module Pkce
    Public Function GenerateCodeVerifier() As String
    ' 32 random bytes make 44 Base64 characters with one '=' pad, so the verifier is 43 characters
    ' after Base64UrlEncode.
    Dim bytes(31) As Byte
        Using rng = New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return Base64UrlEncode(bytes)
    End Function

    ''' <summary>
    ''' The challenge is Base64Url(SHA-256(ASCII bytes of the verifier)). The 32-byte hash also
    ''' gives 43 characters, and ASCII is enough because the verifier holds only URL-safe Base64
    ''' characters.
    ''' </summary>
    Public Function ComputeCodeChallengeS256(codeVerifier As String) As String
#Disable Warning SYSLIB0021 ' Types ou membres obsolètes
        Using sha As SHA256 = SHA256.Create()
#Enable Warning SYSLIB0021 ' Types ou membres obsolètes
            Dim data = Encoding.ASCII.GetBytes(codeVerifier)
            Dim hash = sha.ComputeHash(data)
            Return Base64UrlEncode(hash)
        End Using
    End Function

    Private Function Base64UrlEncode(data As Byte()) As String
        ' Strips the padding and swaps '+' and '/' for '-' and '_', so the value fits in a query
        ' string.
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Module
