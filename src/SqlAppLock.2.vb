Imports System.Data
Imports System.Data.SqlClient

Public Class SqlAppLock

  Private ReadOnly _connStr As String

  Public Sub New(connStr As String)
    _connStr = connStr
  End Sub

  ''' <summary>
  ''' Returns the open connection holding the lock, or Nothing; disposing that connection releases
  ''' the lock.
  ''' </summary>
  Public Function TryAcquire(lockName As String, timeoutMs As Integer) As SqlConnection
    Dim conn As New SqlConnection(_connStr)
    conn.Open()

    Using cmd As New SqlCommand("sp_getapplock", conn)
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.AddWithValue("@Resource", lockName)
      cmd.Parameters.AddWithValue("@LockMode", "Exclusive")
      cmd.Parameters.AddWithValue("@LockOwner", "Session")
      cmd.Parameters.AddWithValue("@LockTimeout", timeoutMs)

      Dim p = cmd.Parameters.Add("@Result", SqlDbType.Int)
      p.Direction = ParameterDirection.ReturnValue

      cmd.ExecuteNonQuery()

      ' sp_getapplock returns 0 or 1 when granted, negative on timeout or failure.
      If CInt(p.Value) >= 0 Then
        Return conn
      End If
    End Using

    conn.Dispose()
    Return Nothing
  End Function

End Class
