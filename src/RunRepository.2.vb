Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Records one row per sync run. InsertRunStarted creates the row with status STARTED, and
''' MarkRunEnded later closes it by RunId, so both calls must use the same Guid.
''' </summary>
Public Class RunRepository
    Private ReadOnly _connStr As String
    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection, so the class keeps no state except the
    ''' connection string.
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
    ''' If no row has this RunId, the UPDATE matches nothing and raises no error. The end time comes
    ''' from the database server's UTC clock, not from the caller's clock.
    ''' </summary>
    Public Sub MarkRunEnded(runId As Guid, status As String, message As String)
        Using conn As New SqlConnection(_connStr)
            conn.Open()
            Using cmd As New SqlCommand("
UPDATE dbo.SellsySyncRun
SET EndedAtUtc = SYSUTCDATETIME(),
    Status = @Status,
    Message = @Message
WHERE RunId = @RunId;", conn)
                cmd.Parameters.Add("@RunId", SqlDbType.UniqueIdentifier).Value = runId
                cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 20).Value = status
                    ' A Nothing message is stored as SQL NULL. A longer message is cut to its
                    ' first 2000 characters to fit the parameter, so a 2500-character error text
                    ' keeps characters 0 to 1999.
                    If message Is Nothing Then
                        cmd.Parameters.Add("@Message", SqlDbType.NVarChar, 2000).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@Message", SqlDbType.NVarChar, 2000).Value =
                        If(message.Length > 2000, message.Substring(0, 2000), message)
                    End If
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
