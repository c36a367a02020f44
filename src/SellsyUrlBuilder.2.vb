Public Module SellsyUrlBuilder

  Public Function BuildCompaniesUrl(baseUrl As String, limit As Integer, offset As String) As String
    Dim url = baseUrl

    ' Ajout du "?" si absent
    If Not url.Contains("?") Then
      url &= "?"
    ElseIf Not url.EndsWith("?") AndAlso Not url.EndsWith("&") Then
      url &= "&"
    End If

    ' Pagination
    url &= $"limit={limit}"
    ' A null, empty or blank offset leaves out the parameter, so only limit is sent.
    If Not String.IsNullOrWhiteSpace(offset) Then
      url &= $"&offset={Uri.EscapeDataString(offset)}"
    End If

    Return url
  End Function

End Module
