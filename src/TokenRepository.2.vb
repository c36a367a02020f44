Imports System.Data.SqlClient
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Keeps a single token row per provider. LoadToken reads it and UpsertToken overwrites it, so the
''' stored tokens are always those last passed to UpsertToken.
''' </summary>
Public Class TokenRepository
    Private ReadOnly _connStr As String
    Private Const ProviderName As String = "SELLSY"

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row exists yet. A NULL refresh token or expiry comes back as Nothing
    ''' in the matching property.
    ''' </summary>
    Public Function LoadToken() As StoredToken
        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
SELECT TOP 1 AccessToken, RefreshToken, ExpiresAtUtc
FROM dbo.SellsyOAuthToken
WHERE Provider = @Provider;", cn)

                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName

                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing

                    Return New StoredToken With {
                        .AccessToken = r.GetString(0),
                        .RefreshToken = If(r.IsDBNull(1), Nothing, r.GetString(1)),
                        .ExpiresAtUtc = If(r.IsDBNull(2), CType(Nothing, DateTime?), r.GetDateTime(2))
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' IF EXISTS then UPDATE, else INSERT, in one batch keeps the provider at one row. UpdatedAtUtc
    ''' is stamped only on the update path.
    ''' </summary>
    Public Sub UpsertToken(accessToken As String, refreshToken As String, expiresAtUtc As DateTime?)
        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
IF EXISTS (SELECT 1 FROM dbo.SellsyOAuthToken WHERE Provider = @Provider)
BEGIN
  UPDATE dbo.SellsyOAuthToken
  SET AccessToken = @AccessToken,
      RefreshToken = @RefreshToken,
      ExpiresAtUtc = @ExpiresAtUtc,
      UpdatedAtUtc = SYSUTCDATETIME()
  WHERE Provider = @Provider;
END
ELSE
BEGIN
  INSERT INTO dbo.SellsyOAuthToken (Provider, AccessToken, RefreshToken, ExpiresAtUtc)
  VALUES (@Provider, @AccessToken, @RefreshToken, @ExpiresAtUtc);
END
", cn)

                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName
                cmd.Parameters.Add("@AccessToken", SqlDbType.NVarChar).Value = accessToken

                ' A blank refresh token is written as NULL, which overwrites any refresh token the
                ' row held before.
                If String.IsNullOrWhiteSpace(refreshToken) Then
                    cmd.Parameters.Add("@RefreshToken", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@RefreshToken", SqlDbType.NVarChar).Value = refreshToken
                End If

                ' The expiry is stored as DateTime2 with no time zone conversion, so callers
                ' should pass UTC values such as those computed from expires_in.
                If expiresAtUtc.HasValue Then
                    cmd.Parameters.Add("@ExpiresAtUtc", SqlDbType.DateTime2).Value = expiresAtUtc.Value
                Else
                    cmd.Parameters.Add("@ExpiresAtUtc", SqlDbType.DateTime2).Value = DBNull.Value
                End If

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
