Imports System.Net.Http
Imports System.Text.Json
Imports System.Collections.Generic

''' <summary>
''' Talks to the CRM's OAuth2 endpoints. It builds the sign-in URL from a challenge made by
''' Pkce.ComputeCodeChallengeS256, trades the returned code plus the stored verifier for tokens, and
''' later renews them.
''' </summary>
Public Class SellsyOAuthClient
    Private ReadOnly _http As HttpClient

    Public Sub New()
        ' One client is created per instance and reused by both token calls. A request that runs
        ' past the 30-second timeout throws instead of waiting.
        _http = New HttpClient()
        _http.Timeout = TimeSpan.FromSeconds(30)
    End Sub

    ''' <summary>
    ''' Construit l'URL d'autorisation Sellsy v2 avec paramètres PKCE
    ''' </summary>
    Public Function BuildAuthorizeUrl(clientId As String, redirectUri As String, scopes As String, state As String, codeChallenge As String) As String
        Dim baseUrl = "https://login.sellsy.com/oauth2/authorization"
        ' Each value is percent-escaped, so a redirect URI containing '?' or '&' cannot split the
        ' query string. The S256 method matches the SHA-256 challenge produced by Pkce.
        Dim qs As New List(Of String) From {
            "response_type=code",
            "client_id=" & Uri.EscapeDataString(clientId),
            "redirect_uri=" & Uri.EscapeDataString(redirectUri),
            "code_challenge=" & Uri.EscapeDataString(codeChallenge),
            "code_challenge_method=S256"
        }
        ' Scope and state are optional and are left out when blank; scopes "a b" become
        ' "scope=a%20b".
        If Not String.IsNullOrWhiteSpace(scopes) Then
            qs.Add("scope=" & Uri.EscapeDataString(scopes))
        End If
        If Not String.IsNullOrWhiteSpace(state) Then
            qs.Add("state=" & Uri.EscapeDataString(state))
        End If

        Return baseUrl & "?" & String.Join("&", qs)
    End Function

    ''' <summary>
    ''' Échange le code contre des tokens en utilisant PKCE
    ''' </summary>
    Public Async Function ExchangeCodeAsync(clientId As String, clientSecret As String,
                                            redirectUri As String, code As String,
                                            codeVerifier As String) As Task(Of (AccessToken As String, RefreshToken As String, ExpiresAtUtc As DateTime?))
        Dim url = "https://login.sellsy.com/oauth2/access-tokens"
        ' The verifier must be the one whose challenge went into the authorization URL, and
        ' redirect_uri must be the same value used there, or the token endpoint refuses the code.
        Dim form As New Dictionary(Of String, String) From {
            {"grant_type", "authorization_code"},
            {"code", code},
            {"redirect_uri", redirectUri},
            {"client_id", clientId},
            {"client_secret", clientSecret},   ' facultatif avec PKCE, mais accepté
            {"code_verifier", codeVerifier}
        }

        Using req As New HttpRequestMessage(HttpMethod.Post, url)
            req.Content = New FormUrlEncodedContent(form)
            Using resp = Await _http.SendAsync(req)
                ' The body is read before the status check, so a failure message carries the
                ' server's error text along with the numeric status.
                Dim body = Await resp.Content.ReadAsStringAsync()
                If Not resp.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Token endpoint error {CInt(resp.StatusCode)}: {body}")
                End If
                Using doc = JsonDocument.Parse(body)
                    ' A reply without access_token makes GetProperty throw, so a success status
                    ' alone does not guarantee a return.
                    Dim accessToken = doc.RootElement.GetProperty("access_token").GetString()
                    Dim refreshToken As String = Nothing
                    If doc.RootElement.TryGetProperty("refresh_token", Nothing) Then
                        refreshToken = doc.RootElement.GetProperty("refresh_token").GetString()
                    End If
                    Dim expiresAt As DateTime? = Nothing
                    If doc.RootElement.TryGetProperty("expires_in", Nothing) Then
                        ' expires_in counts seconds from now, so 3600 yields a UTC time one hour
                        ' after the reply was parsed. A missing expires_in leaves the expiry as
                        ' Nothing.
                        expiresAt = DateTime.UtcNow.AddSeconds(doc.RootElement.GetProperty("expires_in").GetInt32())
                    End If
                    Return (accessToken, refreshToken, expiresAt)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rafraîchit le token en utilisant le refresh_token
    ''' </summary>
    Public Async Function RefreshTokenAsync(clientId As String, clientSecret As String,
                                            refreshToken As String) As Task(Of (AccessToken As String, RefreshToken As String, ExpiresAtUtc As DateTime?))
        Dim url = "https://login.sellsy.com/oauth2/access-tokens"
        ' No redirect URI or verifier is sent; the stored refresh token and the client credentials
        ' are all this grant uses.
        Dim form As New Dictionary(Of String, String) From {
            {"grant_type", "refresh_token"},
            {"refresh_token", refreshToken},
            {"client_id", clientId},
            {"client_secret", clientSecret}
        }

        Using req As New HttpRequestMessage(HttpMethod.Post, url)
            req.Content = New FormUrlEncodedContent(form)
            Using resp = Await _http.SendAsync(req)
                Dim body = Await resp.Content.ReadAsStringAsync()
                If Not resp.IsSuccessStatusCode Then
                    ' Same error pattern as the code exchange, with its own prefix so the message
                    ' shows which grant failed.
                    Throw New InvalidOperationException($"Refresh token endpoint error {CInt(resp.StatusCode)}: {body}")
                End If
                Using doc = JsonDocument.Parse(body)
                    Dim accessToken = doc.RootElement.GetProperty("access_token").GetString()
                    ' Sellsy v2 : si refresh_token non renvoyé, conserver l'ancien
                    Dim newRefresh As String = refreshToken
                    If doc.RootElement.TryGetProperty("refresh_token", Nothing) Then
                        newRefresh = doc.RootElement.GetProperty("refresh_token").GetString()
                    End If
                    Dim expiresAt As DateTime? = Nothing
                    If doc.RootElement.TryGetProperty("expires_in", Nothing) Then
                        expiresAt = DateTime.UtcNow.AddSeconds(doc.RootElement.GetProperty("expires_in").GetInt32())
                    End If
                    ' The returned refresh token is Nothing only if the input was Nothing or the
                    ' server sent a JSON null, so it can be passed straight to
                    ' TokenRepository.UpsertToken.
                    Return (accessToken, newRefresh, expiresAt)
                End Using
            End Using
        End Using
    End Function

End Class
