''' <summary>
''' One stored token row; ExpiresAtUtc is Nothing when unknown.
''' </summary>
Public Class StoredToken
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property ExpiresAtUtc As DateTime?
End Class
