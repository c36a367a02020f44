Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

''' <summary>
''' Wraps one HttpClient whose 60-second timeout covers every request. A request that runs longer
''' throws TaskCanceledException.
''' </summary>
Public Class SellsyHttpClient
    Private ReadOnly _http As HttpClient

    Public Sub New()
        _http = New HttpClient()
        _http.Timeout = TimeSpan.FromSeconds(60)
    End Sub

    ''' <summary>
    ''' The bearer token is set per request, not on the client, so calls with different tokens do
    ''' not affect each other. The response is returned unchecked: a 4xx or 5xx status does not
    ''' throw, and the caller must test and dispose it.
    ''' </summary>
    Public Async Function GetAsync(url As String, bearerToken As String) As Task(Of HttpResponseMessage)
        Dim req As New HttpRequestMessage(HttpMethod.Get, url)
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        ' Clearing first makes JSON the only accepted media type.
        req.Headers.Accept.Clear()
        req.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return Await _http.SendAsync(req)
    End Function

    Public Async Function PostJsonAsync(url As String, bearerToken As String, jsonBody As String) As Task(Of HttpResponseMessage)
        Dim req As New HttpRequestMessage(HttpMethod.Post, url)
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        req.Headers.Accept.Clear()
        req.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        ' The body is encoded as UTF-8, and Content-Type becomes application/json with a utf-8
        ' charset.
        req.Content = New StringContent(jsonBody, Encoding.UTF8, "application/json")

        Return Await _http.SendAsync(req)
    End Function

End Class
