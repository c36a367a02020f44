Imports System.Data.SqlClient
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Holds one stored token row, with Nothing standing for a NULL column.
''' </summary>
Public Class StoredToken
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property ExpiresAtUtc As DateTime?
End Class
