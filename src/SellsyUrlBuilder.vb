Public Module SellsyUrlBuilder
    Public Function BuildCompaniesUrl(baseUrl As String, limit As Integer, offset As String) As String
        Dim url = baseUrl
        If Not url.Contains("?") Then
            url &= "?"
        ElseIf Not url.EndsWith("?") AndAlso Not url.EndsWith("&") Then
            url &= "&"
        End If
        url &= $"limit={limit}"
        ' A blank offset is left out, and any other offset is escaped so reserved characters
        ' survive.
        If Not String.IsNullOrWhiteSpace(offset) Then
            url &= "&offset=" & Uri.EscapeDataString(offset)
        End If
        Return url
    End Function
End Module
