Imports System.Security.Cryptography
Imports System.Text

Public Module Pkce

    ' 43 à 128 caractères, RFC 7636
    Public Function GenerateCodeVerifier() As String
        ' 32 random bytes encode to 44 Base64 characters ending in one padding sign. Trimming that
        ' sign leaves a 43-character verifier, the minimum the length rule above allows.
        Dim bytes(31) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using

        Return Base64UrlEncode(bytes)
    End Function

    ''' <summary>
    ''' Hashes the verifier's ASCII bytes with SHA-256 and encodes the 32-byte digest the same way,
    ''' giving a 43-character challenge.
    ''' </summary>
    Public Function ComputeCodeChallengeS256(codeVerifier As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim ascii = Encoding.ASCII.GetBytes(codeVerifier)
            Dim hash = sha.ComputeHash(ascii)
            Return Base64UrlEncode(hash)
        End Using
    End Function

    Private Function Base64UrlEncode(data() As Byte) As String
        Return Convert.ToBase64String(data) _
            .TrimEnd("="c) _
            .Replace("+"c, "-"c) _
            .Replace("/"c, "_"c)
    End Function

End Module
