''' <summary>
''' Builds fixed endpoint addresses for the remote API. The detail addresses put the id into the
''' path exactly as given.
''' </summary>
Public Module SellsyDocumentUrlBuilder
    Public Function InvoicesSearchUrl() As String
        Return "https://api.sellsy.com/v2/invoices/search"
    End Function

    Public Function CreditNotesSearchUrl() As String
        Return "https://api.sellsy.com/v2/credit-notes/search"
    End Function

    Public Function InvoiceGetUrl(id As String) As String
        Return $"https://api.sellsy.com/v2/invoices/{id}"
    End Function

    Public Function CreditNoteGetUrl(id As String) As String
        Return $"https://api.sellsy.com/v2/credit-notes/{id}"
    End Function

    ''' <summary>
    ''' Adds paging and oldest-first ordering. The offset is escaped and appended only when it is
    ''' not blank. For example, (InvoicesSearchUrl(), 100, "a+b") gives
    ''' ".../invoices/search?limit=100&amp;order_by=created&amp;order_direction=asc&amp;offset=a%2Bb",
    ''' while Nothing gives the first page.
    ''' </summary>
    Public Function BuildSearchUrl(baseUrl As String, limit As Integer, offset As String) As String
        Dim url = $"{baseUrl}?limit={limit}&order_by=created&order_direction=asc"
        If Not String.IsNullOrWhiteSpace(offset) Then
            url &= $"&offset={Uri.EscapeDataString(offset)}"
        End If
        Return url
    End Function

End Module
