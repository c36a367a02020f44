Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Net.Http.Headers

''' <summary>
''' Calls the authorization and token endpoints. It builds the sign-in URL carrying the PKCE
''' challenge, then posts form-encoded requests to swap the returned code, or a refresh token, for
''' an access token, a refresh token and a computed expiry.
''' </summary>
Public Class SellsyOAuthClient
    ''' <summary>
    ''' One HttpClient serves every request this instance makes, and the 30-second timeout applies
    ''' to each send.
    ''' </summary>
    Private ReadOnly _http As HttpClient

    Public Sub New()
        _http = New HttpClient()
        _http.Timeout = TimeSpan.FromSeconds(30)
    End Sub

    ''' <summary>
    ''' The required parameters are always added, while scope and state are added only when
    ''' non-blank. Every value is passed through Uri.EscapeDataString, so scopes "a b" becomes
    ''' "scope=a%20b". codeChallenge should be ComputeCodeChallengeS256 of the verifier saved for
    ''' the later exchange.
    ''' </summary>
    Public Function BuildAuthorizeUrl(clientId As String, redirectUri As String,
                                      scopes As String, state As String,
                                      codeChallenge As String) As String
        Dim authorizeUrl = "https://login.sellsy.com/oauth2/authorization"
        Dim query As New List(Of String) From {
            "response_type=code",
            "client_id=" & Uri.EscapeDataString(clientId),
            "redirect_uri=" & Uri.EscapeDataString(redirectUri),
            "code_challenge=" & Uri.EscapeDataString(codeChallenge),
            "code_challenge_method=S256"
        }

        If Not String.IsNullOrWhiteSpace(scopes) Then
            query.Add("scope=" & Uri.EscapeDataString(scopes))
        End If

        If Not String.IsNullOrWhiteSpace(state) Then
            query.Add("state=" & Uri.EscapeDataString(state))
        End If

        Return $"{authorizeUrl}?{String.Join("&", query)}"
    End Function

    ''' <summary>
    ''' codeVerifier must be the plain verifier whose S256 challenge went into the authorize URL,
    ''' and redirectUri must match the one used there. Otherwise the PKCE and redirect checks of the
    ''' token endpoint fail.
    ''' </summary>
    Public Async Function ExchangeCodeAsync(clientId As String, clientSecret As String,
                                            redirectUri As String, code As String,
                                            codeVerifier As String) _
                                            As Task(Of (AccessToken As String,
                                                        RefreshToken As String,
                                                        ExpiresAtUtc As DateTime?))

        Dim tokenUrl = "https://login.sellsy.com/oauth2/access-tokens"
        Dim form As New Dictionary(Of String, String) From {
            {"grant_type", "authorization_code"},
            {"code", code},
            {"redirect_uri", redirectUri},
            {"client_id", clientId},
            {"client_secret", clientSecret},
            {"code_verifier", codeVerifier}
        }

        Using req = New HttpRequestMessage(HttpMethod.Post, tokenUrl)
            req.Content = New FormUrlEncodedContent(form)
            Using resp = Await _http.SendAsync(req)
                ' The body is read before the status check so the exception message can carry the
                ' endpoint's response text.
                Dim raw = Await resp.Content.ReadAsStringAsync()

                If Not resp.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Token endpoint error {CInt(resp.StatusCode)}: {raw}")
                End If

                Using doc = JsonDocument.Parse(raw)
                    ' GetProperty throws if access_token is missing, so a success response without
                    ' it raises an exception instead of returning Nothing.
                    Dim accessToken As String = doc.RootElement.GetProperty("access_token").GetString()
                    Dim refreshToken As String = Nothing
                    Dim expiresAtUtc As DateTime? = Nothing

                    If doc.RootElement.TryGetProperty("refresh_token", Nothing) Then
                        refreshToken = doc.RootElement.GetProperty("refresh_token").GetString()
                    End If

                    If doc.RootElement.TryGetProperty("expires_in", Nothing) Then
                        Dim expiresIn As Integer = doc.RootElement.GetProperty("expires_in").GetInt32()
                        ' Expiry is taken from the local clock when the response is parsed; for
                        ' example, expires_in = 3600 read at 10:00:00 UTC gives 11:00:00 UTC. No
                        ' margin is subtracted, so callers wanting an early refresh must apply
                        ' their own.
                        expiresAtUtc = DateTime.UtcNow.AddSeconds(expiresIn)
                    End If

                    Return (accessToken, refreshToken, expiresAtUtc)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sends only the refresh token and the client credentials, with no PKCE verifier at this
    ''' stage.
    ''' </summary>
    Public Async Function RefreshTokenAsync(clientId As String, clientSecret As String,
                                            refreshToken As String) _
                                            As Task(Of (AccessToken As String,
                                                        RefreshToken As String,
                                                        ExpiresAtUtc As DateTime?))

        Dim tokenUrl = "https://login.sellsy.com/oauth2/access-tokens"
        Dim form As New Dictionary(Of String, String) From {
            {"grant_type", "refresh_token"},
            {"refresh_token", refreshToken},
            {"client_id", clientId},
            {"client_secret", clientSecret}
        }

        Using req = New HttpRequestMessage(HttpMethod.Post, tokenUrl)
            req.Content = New FormUrlEncodedContent(form)
            Using resp = Await _http.SendAsync(req)
                Dim raw = Await resp.Content.ReadAsStringAsync()

                If Not resp.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Refresh token endpoint error {CInt(resp.StatusCode)}: {raw}")
                End If

                Using doc = JsonDocument.Parse(raw)
                    Dim accessToken As String = doc.RootElement.GetProperty("access_token").GetString()
                    ' Starts from the token passed in, so when the response carries no
                    ' refresh_token the caller gets the old one back and can store it again
                    ' without losing it.
                    Dim newRefreshToken As String = refreshToken
                    Dim expiresAtUtc As DateTime? = Nothing

                    If doc.RootElement.TryGetProperty("refresh_token", Nothing) Then
                        newRefreshToken = doc.RootElement.GetProperty("refresh_token").GetString()
                    End If

                    If doc.RootElement.TryGetProperty("expires_in", Nothing) Then
                        ' Uses the same expiry calculation as the code exchange. The result stays
                        ' Nothing when expires_in is absent, and TokenRepository then stores NULL.
                        Dim expiresIn As Integer = doc.RootElement.GetProperty("expires_in").GetInt32()
                        expiresAtUtc = DateTime.UtcNow.AddSeconds(expiresIn)
                    End If

                    Return (accessToken, newRefreshToken, expiresAtUtc)
                End Using
            End Using
        End Using
    End Function
End Class
