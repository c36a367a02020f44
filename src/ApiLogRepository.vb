Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Writes one row to the API log table per call, trimming or nulling values so they fit the
''' parameter sizes declared below.
''' </summary>
Public Class ApiLogRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Each call opens its own connection and runs a single autocommitted INSERT. Blank or
    ''' whitespace-only entityType, sellsyId, requestHash, responseSnippet and err are stored as
    ''' NULL rather than as empty text.
    ''' </summary>
    Public Sub InsertApiLog(
        runId As Guid,
        entityType As String,
        sellsyId As String,
        httpMethod As String,
        url As String,
        httpStatus As Integer?,
        requestHash As String,
        responseSnippet As String,
        err As String
    )
        Using cn As New SqlConnection(_connStr)
            cn.Open()
            Using cmd As New SqlCommand("
INSERT INTO dbo.SellsyApiLog
(RunId, EntityType, SellsyId, HttpMethod, Url, HttpStatus, RequestHash, ResponseSnippet, Error)
VALUES
(@RunId, @EntityType, @SellsyId, @HttpMethod, @Url, @HttpStatus, @RequestHash, @ResponseSnippet, @Error);", cn)

                cmd.Parameters.Add("@RunId", SqlDbType.UniqueIdentifier).Value = runId
                cmd.Parameters.Add("@EntityType", SqlDbType.NVarChar, 50).Value = If(String.IsNullOrWhiteSpace(entityType), CType(DBNull.Value, Object), entityType)
                cmd.Parameters.Add("@SellsyId", SqlDbType.NVarChar, 50).Value = If(String.IsNullOrWhiteSpace(sellsyId), CType(DBNull.Value, Object), sellsyId)
                cmd.Parameters.Add("@HttpMethod", SqlDbType.NVarChar, 10).Value = httpMethod
                ' Keeps only the first 500 characters to match the parameter size, so a
                ' 750-character URL is stored as characters 0 to 499.
                cmd.Parameters.Add("@Url", SqlDbType.NVarChar, 500).Value = If(url.Length > 500, url.Substring(0, 500), url)

                ' A Nothing status becomes NULL, so it stays distinct from any real status code.
                If httpStatus Is Nothing Then
                    cmd.Parameters.Add("@HttpStatus", SqlDbType.Int).Value = DBNull.Value
                Else
                    cmd.Parameters.Add("@HttpStatus", SqlDbType.Int).Value = httpStatus.Value
                End If

                cmd.Parameters.Add("@RequestHash", SqlDbType.Char, 64).Value = If(String.IsNullOrWhiteSpace(requestHash), CType(DBNull.Value, Object), requestHash)
                ' The text is cut to 2000 characters only after the blank check, so a
                ' 5000-character body keeps just its first 2000.
                cmd.Parameters.Add("@ResponseSnippet", SqlDbType.NVarChar, 2000).Value = If(
                    String.IsNullOrWhiteSpace(responseSnippet),
                    CType(DBNull.Value, Object),
                    (If(responseSnippet.Length <= 2000, responseSnippet, responseSnippet.Substring(0, 2000)))
                )
                ' No size is given here, so the error text is passed in full with no truncation.
                cmd.Parameters.Add("@Error", SqlDbType.NVarChar).Value = If(String.IsNullOrWhiteSpace(err), CType(DBNull.Value, Object), err)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
