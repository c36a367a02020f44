Imports Microsoft.Data.SqlClient
Imports System.Data

Public Class SqlAppLock
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' On success this returns the open connection, and the session-owned lock lasts until the
    ''' caller disposes it. It returns Nothing when the lock is not granted.
    ''' </summary>
    Public Function TryAcquire(lockName As String, timeoutMs As Integer) As SqlConnection
        Dim cn As New SqlConnection(_connStr)
        Try
            cn.Open()

            Using cmd As New SqlCommand("sp_getapplock", cn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Resource", lockName)
                cmd.Parameters.AddWithValue("@LockMode", "Exclusive")
                cmd.Parameters.AddWithValue("@LockOwner", "Session")
                ' A value of 0 fails at once if another session holds the lock, and -1 waits without
                ' limit.
                cmd.Parameters.AddWithValue("@LockTimeout", timeoutMs)

                Dim retParam = cmd.Parameters.Add("@Result", SqlDbType.Int)
                retParam.Direction = ParameterDirection.ReturnValue

                cmd.ExecuteNonQuery()

                ' sp_getapplock retourne >= 0 si acquis
                If CInt(retParam.Value) >= 0 Then
                    Return cn ' on garde la session ouverte (lock reste valide tant que la connexion est ouverte)
                End If
            End Using
        Catch
            ' An error during the call closes the connection too, so none is left open.
            cn.Dispose()
            Throw
        End Try

        ' On failure the connection is closed, so no session is left open.
        cn.Dispose()
        Return Nothing
    End Function

End Class
