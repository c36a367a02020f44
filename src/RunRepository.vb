Imports Microsoft.Data.SqlClient

''' <summary>
''' Records the lifecycle of one sync run in dbo.SellsySyncRun: InsertRunStarted creates the row and
''' MarkRunEnded later finds it by RunId, so both calls must be given the same Guid.
''' </summary>
Public Class RunRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Inserts the row with Status STARTED and leaves the end time and message for MarkRunEnded to
    ''' fill in; unlike MarkRunEnded, any connection or SQL exception here reaches the caller.
    ''' </summary>
    Public Sub InsertRunStarted(runId As Guid, machineName As String, userName As String)
        Using conn As New SqlConnection(_connStr)
            conn.Open()

            Using cmd As New SqlCommand("
INSERT INTO dbo.SellsySyncRun (RunId, Status, MachineName, UserName)
VALUES (@RunId, N'STARTED', @MachineName, @UserName);", conn)

                cmd.Parameters.Add("@RunId", SqlDbType.UniqueIdentifier).Value = runId
                cmd.Parameters.Add("@MachineName", SqlDbType.NVarChar, 128).Value = machineName
                cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 128).Value = userName

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Closes the run by stamping EndedAtUtc with the server's UTC clock; if no row has this RunId,
    ''' the update changes nothing and raises no error.
    ''' </summary>
    Public Sub MarkRunEnded(runId As Guid, status As String, message As String)
        Try
            Using conn As New SqlConnection(_connStr)
                conn.Open()

                Using cmd As New SqlCommand("
UPDATE dbo.SellsySyncRun
SET EndedAtUtc = SYSUTCDATETIME(),
    Status = @Status,
    Message = @Message
WHERE RunId = @RunId;", conn)

                    cmd.CommandType = CommandType.Text

                    ' A Nothing status is stored as ERROR, so the Status column always gets a
                    ' value.
                    Dim safeStatus As String = If(status, "ERROR")
                    cmd.Parameters.Add("@RunId", SqlDbType.UniqueIdentifier).Value = runId
                    cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 20).Value = safeStatus

                    Dim msgValue As Object
                    ' Blank or whitespace-only messages become NULL; messages over 2000 characters
                    ' keep only their first 2000 to fit the parameter, e.g. a 2500-character text
                    ' keeps characters 0 to 1999.
                    If String.IsNullOrWhiteSpace(message) Then
                        msgValue = DBNull.Value
                    Else
                        msgValue = If(message.Length > 2000, message.Substring(0, 2000), message)
                    End If

                    cmd.Parameters.Add("@Message", SqlDbType.NVarChar, 2000).Value = msgValue

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' Every failure is only written to the console and never rethrown, so a caller can
            ' call this from its own error handling without a second exception escaping.
            Console.WriteLine($"[MarkRunEnded] {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub


End Class
