Imports System.Data.SqlClient
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Writes one row per API call into the log table. Each call opens and closes its own connection,
''' so the instance holds only the connection string. Blank or whitespace-only optional text values
''' become NULL rather than empty strings.
''' </summary>
Public Class ApiLogRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    Public Sub InsertApiLog(runId As Guid, entityType As String, sellsyId As String,
                       httpMethod As String, url As String,
                       httpStatus As Integer?, requestHash As String,
                       responseSnippet As String, err As String)

        Using cn = New SqlConnection(_connStr)
            cn.Open()
            Using cmd = New SqlCommand("
INSERT INTO dbo.SellsyApiLog
(RunId, EntityType, SellsyId, HttpMethod, Url, HttpStatus, RequestHash, ResponseSnippet, Error)
VALUES
(@RunId, @EntityType, @SellsyId, @HttpMethod, @Url, @HttpStatus, @RequestHash, @ResponseSnippet, @Error);", cn)

                cmd.Parameters.Add("@RunId", SqlDbType.UniqueIdentifier).Value = runId
                cmd.Parameters.Add("@EntityType", SqlDbType.NVarChar, 50).Value =
                    If(String.IsNullOrWhiteSpace(entityType), DBNull.Value, entityType)

                cmd.Parameters.Add("@SellsyId", SqlDbType.NVarChar, 50).Value =
                    If(String.IsNullOrWhiteSpace(sellsyId), DBNull.Value, sellsyId)

                ' The HTTP method goes in as given. The URL is cut to its first 500 characters so
                ' it fits the parameter size; for example, a 620-character URL keeps only
                ' characters 1 to 500.
                cmd.Parameters.Add("@HttpMethod", SqlDbType.NVarChar, 10).Value = httpMethod
                ' URL peut être longue (si tu mets la query string) -> on prévoit large
                cmd.Parameters.Add("@Url", SqlDbType.NVarChar, 500).Value =
                    If(url.Length > 500, url.Substring(0, 500), url)

                If httpStatus.HasValue Then
                    cmd.Parameters.Add("@HttpStatus", SqlDbType.Int).Value = httpStatus.Value
                Else
                    cmd.Parameters.Add("@HttpStatus", SqlDbType.Int).Value = DBNull.Value
                End If

                ' The parameter is declared as fixed-length Char(64), so SQL Server pads a shorter
                ' hash with trailing spaces.
                cmd.Parameters.Add("@RequestHash", SqlDbType.Char, 64).Value =
                    If(String.IsNullOrWhiteSpace(requestHash), DBNull.Value, requestHash)

                ' Snippet limité
                cmd.Parameters.Add("@ResponseSnippet", SqlDbType.NVarChar, 2000).Value =
                    If(Not String.IsNullOrWhiteSpace(responseSnippet),
                       If(responseSnippet.Length <= 2000, responseSnippet, responseSnippet.Substring(0, 2000)),
                       DBNull.Value)

                ' The response snippet is cut to 2000 characters, but the error text has no
                ' declared size and is sent whole.
                cmd.Parameters.Add("@Error", SqlDbType.NVarChar).Value =
                    If(String.IsNullOrWhiteSpace(err), DBNull.Value, err)

                ' The insert runs synchronously, and any SQL error reaches the caller, so a failed
                ' log write surfaces as an exception from this method.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
