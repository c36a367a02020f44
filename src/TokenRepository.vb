Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Stores a single access/refresh token pair under one fixed provider name, read by LoadToken and
''' replaced in place by UpsertToken.
''' </summary>
Public Class TokenRepository
    Private ReadOnly _connStr As String
    Private Const ProviderName As String = "SELLSY"

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row exists for the provider, and a NULL refresh token or expiry
    ''' comes back as Nothing.
    ''' </summary>
    Public Function LoadToken() As StoredToken
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
SELECT TOP 1 AccessToken, RefreshToken, ExpiresAtUtc
FROM dbo.SellsyOAuthToken
WHERE Provider = @Provider;", cn)
                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName

                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing
                    ' GetDateTime gives a DateTime with Kind Unspecified, even though the value
                    ' was written as UTC.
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
    ''' Updates the provider row when one exists and inserts it otherwise, so repeated calls keep a
    ''' single row. UpdatedAtUtc is set only on the update path.
    ''' </summary>
    Public Sub UpsertToken(accessToken As String, refreshToken As String, expiresAtUtc As DateTime?)
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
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
                ' A blank refresh token is written as NULL, and on update this overwrites any
                ' refresh token stored before. Callers renewing tokens must therefore pass the one
                ' RefreshTokenAsync returned.
                If String.IsNullOrWhiteSpace(refreshToken) Then
                    cmd.Parameters.Add("@RefreshToken", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@RefreshToken", SqlDbType.NVarChar).Value = refreshToken
                End If
                ' A missing expiry is stored as NULL, which LoadToken turns back into Nothing.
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
