Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' One HttpClient is shared by all calls, with a 60-second timeout per request, and every request
''' carries a bearer token and a JSON Accept header.
''' </summary>
Public Class SellsyHttpClient
    Private ReadOnly _http As HttpClient

    Public Sub New()
        _http = New HttpClient()
        _http.Timeout = TimeSpan.FromSeconds(60)
    End Sub

    ''' <summary>
    ''' The response comes back whatever its status code; only network failures or the timeout raise
    ''' an exception, so callers must check the status themselves.
    ''' </summary>
    Public Async Function GetAsync(url As String, bearerToken As String) As Task(Of HttpResponseMessage)
        Dim req As New HttpRequestMessage(HttpMethod.Get, url)
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        ' Clearing first leaves application/json as the only Accept value on the request.
        req.Headers.Accept.Clear()
        req.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        Return Await _http.SendAsync(req)
    End Function

    Public Async Function PostJsonAsync(url As String, bearerToken As String, jsonBody As String) As Task(Of HttpResponseMessage)
        Dim req As New HttpRequestMessage(HttpMethod.Post, url)
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        req.Headers.Accept.Clear()
        req.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        ' jsonBody is sent unchanged as UTF-8 with a JSON content type, so it must already be
        ' serialized text.
        req.Content = New StringContent(jsonBody, Encoding.UTF8, "application/json")

        Return Await _http.SendAsync(req)
    End Function
End Class
