''' <summary>
''' Builds the endpoint addresses for the service's v2 API; the two search helpers return base URLs
''' that BuildSearchUrl then extends with paging.
''' </summary>
Public Module SellsyDocumentUrlBuilder
    Public Function InvoicesSearchUrl() As String
        Return "https://api.sellsy.com/v2/invoices/search"
    End Function

    Public Function CreditNotesSearchUrl() As String
        Return "https://api.sellsy.com/v2/credit-notes/search"
    End Function

    ''' <summary>
    ''' id is inserted as given with no escaping, unlike the offset in BuildSearchUrl.
    ''' </summary>
    Public Function InvoiceGetUrl(id As String) As String
        Return $"https://api.sellsy.com/v2/invoices/{id}"
    End Function

    Public Function CreditNoteGetUrl(id As String) As String
        Return $"https://api.sellsy.com/v2/credit-notes/{id}"
    End Function
    ''' <summary>
    ''' Pages are always requested oldest first by creation date; a blank offset adds no offset
    ''' part, otherwise it is escaped, so limit 100 and offset "a b" end in
    ''' "limit=100&amp;order_by=created&amp;order_direction=asc&amp;offset=a%20b".
    ''' </summary>
    Public Function BuildSearchUrl(baseUrl As String, limit As Integer, offset As String) As String
        Dim url As String = $"{baseUrl}?limit={limit}&order_by=created&order_direction=asc"
        If Not String.IsNullOrWhiteSpace(offset) Then
            url &= $"&offset={Uri.EscapeDataString(offset)}"
        End If
        Return url
    End Function
End Module
