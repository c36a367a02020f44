Imports System.Data.SqlClient
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Keeps PKCE verifiers and their state values under one fixed provider key. This lets the verifier
''' made before the authorize redirect be read back when the returned code is exchanged.
''' </summary>
Public Class PkceRepository
    Private ReadOnly _connStr As String
    Private Const ProviderName As String = "SELLSY"

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Always inserts a new row and never updates one. Older rows stay until Cleanup removes them,
    ''' and a blank state is stored as NULL.
    ''' </summary>
    Public Sub Save(codeVerifier As String, state As String)
        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
INSERT INTO dbo.SellsyOAuthPkce (Provider, CodeVerifier, State)
VALUES (@Provider, @CodeVerifier, @State);", cn)

                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName
                cmd.Parameters.Add("@CodeVerifier", SqlDbType.NVarChar, 200).Value = codeVerifier

                If String.IsNullOrWhiteSpace(state) Then
                    cmd.Parameters.Add("@State", SqlDbType.NVarChar, 100).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@State", SqlDbType.NVarChar, 100).Value = state
                End If

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the newest row by CreatedAtUtc counts, so a verifier saved later is the one returned,
    ''' even if an earlier sign-in is still pending.
    ''' </summary>
    Public Function LoadLatest() As (CodeVerifier As String, State As String)
        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
SELECT TOP 1 CodeVerifier, State
FROM dbo.SellsyOAuthPkce
WHERE Provider = @Provider
ORDER BY CreatedAtUtc DESC;", cn)

                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName

                Using r = cmd.ExecuteReader()
                    ' With no row for the provider, both tuple fields are Nothing, so callers must
                    ' check CodeVerifier before using it in an exchange.
                    If Not r.Read() Then Return (Nothing, Nothing)

                    Dim cv = r.GetString(0)
                    Dim st = If(r.IsDBNull(1), Nothing, r.GetString(1))

                    Return (cv, st)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Numbers the provider's rows newest first and deletes every row numbered above keepLast. For
    ''' example, 5 rows with keepLast = 2 lose rows 3 to 5, and keepLast = 0 deletes all of them.
    ''' </summary>
    Public Sub Cleanup(keepLast As Integer)
        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
WITH cte AS (
    SELECT Id,
           ROW_NUMBER() OVER (ORDER BY CreatedAtUtc DESC) AS rn
    FROM dbo.SellsyOAuthPkce
    WHERE Provider = @Provider
)
DELETE FROM cte WHERE rn > @KeepLast;", cn)

                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName
                cmd.Parameters.Add("@KeepLast", SqlDbType.Int).Value = keepLast
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
