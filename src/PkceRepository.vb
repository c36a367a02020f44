Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Keeps the PKCE code verifier and state made for each sign-in link, and every row shares one
''' fixed provider name.
''' </summary>
Public Class PkceRepository
    Private ReadOnly _connStr As String
    Private Const ProviderName As String = "SELLSY"

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Always inserts a new row rather than replacing one, so earlier challenges stay until Cleanup
    ''' removes them. A blank state is stored as NULL.
    ''' </summary>
    Public Sub Save(codeVerifier As String, state As String)
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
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
    ''' Returns the verifier and state of the newest row for the provider, or two Nothing values
    ''' when no row exists. No state is taken as input, so the row picked is always the newest,
    ''' whatever state came back.
    ''' </summary>
    Public Function LoadLatest() As (CodeVerifier As String, State As String)
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
SELECT TOP 1 CodeVerifier, State
FROM dbo.SellsyOAuthPkce
WHERE Provider = @Provider
ORDER BY CreatedAtUtc DESC;", cn)
                cmd.Parameters.Add("@Provider", SqlDbType.NVarChar, 50).Value = ProviderName

                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return (Nothing, Nothing)
                    Dim codeVerifier As String = r.GetString(0)
                    ' A NULL state, saved from a blank one, comes back as Nothing.
                    Dim state As String = If(r.IsDBNull(1), Nothing, r.GetString(1))
                    Return (codeVerifier, state)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Numbers the rows newest first and deletes every row ranked past keepLast. With 5 rows and
    ''' keepLast 2, ranks 3 to 5, the three oldest, are deleted; keepLast 0 deletes all of them.
    ''' </summary>
    Public Sub Cleanup(keepLast As Integer)
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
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
