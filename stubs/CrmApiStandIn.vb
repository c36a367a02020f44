' Stand-in for the CRM's v2 API and its OAuth2 sign-in, which cannot be reached from these machines.
' It is an HTTP proxy on 127.0.0.1: .NET's HttpClient (HTTPS_PROXY) and curl (-x) open a CONNECT
' tunnel to api.sellsy.com or login.sellsy.com on port 443, and the stand-in opens TLS itself with a
' self-signed certificate for both names that it makes at start and writes as PEM (SSL_CERT_FILE).
' Inside the tunnel it answers HTTP/1.1 requests from its JSON data file; every answer is computed
' from the request and that data. Any other host is refused.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Threading

Public Class CrmApiStandIn
    Private Shared ReadOnly Hosts As String() = {"api.sellsy.com", "login.sellsy.com"}

    Private ReadOnly _data As JsonNode
    Private ReadOnly _certificate As X509Certificate2
    Private ReadOnly _codes As New Dictionary(Of String, (ClientId As String, RedirectUri As String, Challenge As String))
    Private ReadOnly _accessTokens As New HashSet(Of String)
    Private ReadOnly _refreshTokens As New Dictionary(Of String, String)

    Public Sub New(dataPath As String, certificatePath As String)
        _data = JsonNode.Parse(File.ReadAllText(dataPath))
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=CRM API stand-in", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim names As New SubjectAlternativeNameBuilder()
            For Each host In Hosts
                names.AddDnsName(host)
            Next
            request.CertificateExtensions.Add(names.Build())
            request.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment Or X509KeyUsageFlags.KeyCertSign, True))
            request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
            request.CertificateExtensions.Add(New X509SubjectKeyIdentifierExtension(request.PublicKey, False))
            Using created = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1))
                _certificate = X509CertificateLoader.LoadPkcs12(created.Export(X509ContentType.Pfx), Nothing)
                File.WriteAllText(certificatePath, created.ExportCertificatePem() & vbLf)
            End Using
        End Using
    End Sub

    ''' <summary>Listens on 127.0.0.1 (port 0 picks a free one) and returns the port in use.</summary>
    Public Function Start(port As Integer) As Integer
        Return Listen(port, AddressOf Serve)
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim plain = client.GetStream()
                Dim connect = ReadHead(plain)
                If connect Is Nothing Then Return
                Dim target = connect(0).Split(" "c)
                Dim host = target(1).Split(":"c)(0).ToLowerInvariant()
                If target(0) <> "CONNECT" OrElse Not target(1).EndsWith(":443") OrElse Not Hosts.Contains(host) Then
                    Console.WriteLine($"[api] refused {connect(0)}")
                    WriteResponse(plain, 403, ErrorBody("forbidden", "the stand-in only serves api.sellsy.com and login.sellsy.com on port 443"))
                    Return
                End If
                WriteAscii(plain, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using tls As New SslStream(plain)
                    tls.AuthenticateAsServer(_certificate)
                    Do
                        Dim head = ReadHead(tls)
                        If head Is Nothing Then Exit Do
                        Dim headers = head.Skip(1).Where(Function(l) l.Contains(":"c)).ToDictionary(
                            Function(l) l.Substring(0, l.IndexOf(":"c)).Trim().ToLowerInvariant(), Function(l) l.Substring(l.IndexOf(":"c) + 1).Trim())
                        Dim body(If(headers.ContainsKey("content-length"), CInt(headers("content-length")), 0) - 1) As Byte
                        tls.ReadExactly(body, 0, body.Length)
                        Dim parts = head(0).Split(" "c)
                        Dim answer = Route(host, parts(0), parts(1), headers, Encoding.UTF8.GetString(body))
                        Console.WriteLine($"[api] {parts(0)} https://{host}{parts(1)} -> {answer.Status}")
                        WriteResponse(tls, answer.Status, answer.Body, answer.Location)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.WriteLine($"[api] {ex.Message}")
        End Try
    End Sub

    ''' <summary>Reads a request line and its headers up to the blank line; Nothing at end of stream.</summary>
    Private Shared Function ReadHead(stream As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Dim line As New StringBuilder()
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then
                If line.Length = 0 Then Return lines
                lines.Add(line.ToString())
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
    End Function

    Private Shared Sub WriteResponse(stream As Stream, status As Integer, json As String, Optional location As String = Nothing)
        Dim body = If(json Is Nothing, Array.Empty(Of Byte)(), Encoding.UTF8.GetBytes(json))
        Dim head As New StringBuilder($"HTTP/1.1 {status} {CType(status, HttpStatusCode)}{vbCrLf}")
        If location IsNot Nothing Then head.Append($"Location: {location}{vbCrLf}")
        If body.Length > 0 Then head.Append($"Content-Type: application/json{vbCrLf}")
        head.Append($"Content-Length: {body.Length}{vbCrLf}{vbCrLf}")
        WriteAscii(stream, head.ToString())
        stream.Write(body, 0, body.Length)
        stream.Flush()
    End Sub

    Private Shared Sub WriteAscii(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function ParseForm(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair In text.Split("&"c, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = pair.Split("="c, 2)
            result(Uri.UnescapeDataString(kv(0).Replace("+"c, " "c))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+"c, " "c)), "")
        Next
        Return result
    End Function

    Private Shared Function Field(values As Dictionary(Of String, String), name As String) As String
        Return If(values.ContainsKey(name), values(name), "")
    End Function

    Private Shared Function NewSecret(byteCount As Integer) As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(byteCount)).ToLowerInvariant()
    End Function

    Private Shared Function ErrorBody(code As String, description As String) As String
        Return New JsonObject From {{"error", code}, {"error_description", description}}.ToJsonString()
    End Function

    ' ---- routing ----

    Private Function Route(host As String, method As String, target As String, headers As Dictionary(Of String, String), body As String) As (Status As Integer, Body As String, Location As String)
        Dim path = target.Split("?"c)(0)
        Dim query = ParseForm(If(target.Contains("?"c), target.Substring(target.IndexOf("?"c) + 1), ""))
        SyncLock _codes
            If host = "login.sellsy.com" Then
                If method = "GET" AndAlso path = "/oauth2/authorization" Then Return Authorize(query)
                If method = "POST" AndAlso path = "/oauth2/access-tokens" Then Return IssueTokens(ParseForm(body))
                Return (404, ErrorBody("not_found", path), Nothing)
            End If

            Dim authorization As String = Nothing
            headers.TryGetValue("authorization", authorization)
            If authorization Is Nothing OrElse Not authorization.StartsWith("Bearer ") OrElse Not _accessTokens.Contains(authorization.Substring(7).Trim()) Then
                Return (401, ErrorBody("unauthorized", "a live Bearer access token is required"), Nothing)
            End If
        End SyncLock

        Dim segments = path.Trim("/"c).Split("/"c)
        If segments.Length < 2 OrElse segments(0) <> "v2" Then Return (404, ErrorBody("not_found", path), Nothing)
        Dim documents = If(segments(1) = "invoices", "invoices", If(segments(1) = "credit-notes", "credit_notes", Nothing))

        If method = "GET" AndAlso segments.Length = 2 AndAlso segments(1) = "companies" Then
            Dim offset = 0
            If query.ContainsKey("offset") AndAlso Not Integer.TryParse(query("offset"), offset) Then Return (400, ErrorBody("invalid_offset", query("offset")), Nothing)
            Return (200, Page(_data("companies").AsArray(), query, offset, False), Nothing)
        End If
        If method = "POST" AndAlso documents IsNot Nothing AndAlso segments.Length = 3 AndAlso segments(2) = "search" Then
            Dim offset = 0
            If query.ContainsKey("offset") Then
                Try
                    offset = Integer.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(query("offset"))), CultureInfo.InvariantCulture)
                Catch ex As FormatException
                    Return (400, ErrorBody("invalid_offset", query("offset")), Nothing)
                End Try
            End If
            Dim ordered = _data(documents).AsArray().OrderBy(Function(d) DateTimeOffset.Parse(d("created").ToString(), CultureInfo.InvariantCulture))
            Return (200, Page(ordered, query, offset, True), Nothing)
        End If
        If method = "GET" AndAlso documents IsNot Nothing AndAlso segments.Length = 3 Then
            Dim found = _data(documents).AsArray().FirstOrDefault(Function(d) d("id").ToString() = segments(2))
            If found Is Nothing Then Return (404, ErrorBody("not_found", $"{documents} {segments(2)}"), Nothing)
            Return (200, found.ToJsonString(), Nothing)
        End If
        Return (404, ErrorBody("not_found", path), Nothing)
    End Function

    ''' <summary>
    ''' One page of items with {limit, count, total, offset}; offset is the next position (a number,
    ''' or for searches a string cursor), or null after the last page.
    ''' </summary>
    Private Shared Function Page(items As IEnumerable(Of JsonNode), query As Dictionary(Of String, String), offset As Integer, cursor As Boolean) As String
        Dim limit = If(query.ContainsKey("limit"), Integer.Parse(query("limit"), CultureInfo.InvariantCulture), 100)
        Dim all = items.ToList()
        Dim taken = all.Skip(offset).Take(limit).Select(Function(n) n.DeepClone()).ToArray()
        Dim nextPosition = offset + taken.Length
        Dim nextOffset As JsonNode = Nothing
        If nextPosition < all.Count Then
            nextOffset = If(cursor, JsonValue.Create(Convert.ToBase64String(Encoding.UTF8.GetBytes(nextPosition.ToString(CultureInfo.InvariantCulture)))), JsonValue.Create(nextPosition))
        End If
        Return New JsonObject From {
            {"data", New JsonArray(taken)},
            {"pagination", New JsonObject From {{"limit", limit}, {"count", taken.Length}, {"total", all.Count}, {"offset", nextOffset}}}
        }.ToJsonString()
    End Function

    Private Function FindClient(clientId As String) As JsonNode
        Return _data("clients").AsArray().FirstOrDefault(Function(c) c("client_id").ToString() = clientId)
    End Function

    ''' <summary>Stands in for the sign-in page: a valid request is answered with a 302 carrying a new single-use code.</summary>
    Private Function Authorize(query As Dictionary(Of String, String)) As (Integer, String, String)
        Dim value = Function(name As String) Field(query, name)
        Dim client = FindClient(value("client_id"))
        Dim problem As String = Nothing
        If value("response_type") <> "code" Then
            problem = "response_type must be code"
        ElseIf client Is Nothing Then
            problem = "unknown client_id"
        ElseIf Not client("redirect_uris").AsArray().Any(Function(u) u.ToString() = value("redirect_uri")) Then
            problem = "redirect_uri is not registered for this client"
        ElseIf value("code_challenge") = "" OrElse value("code_challenge_method") <> "S256" Then
            problem = "a code_challenge with code_challenge_method=S256 is required"
        End If
        If problem IsNot Nothing Then Return (400, ErrorBody("invalid_request", problem), Nothing)

        Dim code = NewSecret(16)
        _codes(code) = (value("client_id"), value("redirect_uri"), value("code_challenge"))
        Dim location = value("redirect_uri") & If(value("redirect_uri").Contains("?"c), "&", "?") & "code=" & code
        If value("state") <> "" Then location &= "&state=" & Uri.EscapeDataString(value("state"))
        Return (302, Nothing, location)
    End Function

    Private Function IssueTokens(form As Dictionary(Of String, String)) As (Integer, String, String)
        Dim value = Function(name As String) Field(form, name)
        Dim client = FindClient(value("client_id"))
        If client Is Nothing OrElse client("client_secret").ToString() <> value("client_secret") Then
            Return (401, ErrorBody("invalid_client", "unknown client or wrong client_secret"), Nothing)
        End If

        Select Case value("grant_type")
            Case "authorization_code"
                Dim bound As (ClientId As String, RedirectUri As String, Challenge As String) = Nothing
                If Not _codes.TryGetValue(value("code"), bound) Then Return (400, ErrorBody("invalid_grant", "unknown or used code"), Nothing)
                _codes.Remove(value("code"))
                If bound.ClientId <> value("client_id") OrElse bound.RedirectUri <> value("redirect_uri") Then
                    Return (400, ErrorBody("invalid_grant", "code was issued to another client or redirect_uri"), Nothing)
                End If
                Dim challenge = Convert.ToBase64String(SHA256.HashData(Encoding.ASCII.GetBytes(value("code_verifier")))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
                If challenge <> bound.Challenge Then Return (400, ErrorBody("invalid_grant", "code_verifier does not match the code_challenge"), Nothing)
            Case "refresh_token"
                Dim owner As String = Nothing
                If Not _refreshTokens.TryGetValue(value("refresh_token"), owner) OrElse owner <> value("client_id") Then
                    Return (400, ErrorBody("invalid_grant", "unknown or used refresh_token"), Nothing)
                End If
                _refreshTokens.Remove(value("refresh_token"))
            Case Else
                Return (400, ErrorBody("unsupported_grant_type", value("grant_type")), Nothing)
        End Select

        Dim accessToken = NewSecret(24)
        Dim refreshToken = NewSecret(24)
        _accessTokens.Add(accessToken)
        _refreshTokens(refreshToken) = value("client_id")
        Dim expiresIn = If(_data("expires_in") Is Nothing, 3600, CInt(_data("expires_in").GetValue(Of Integer)()))
        Return (200, New JsonObject From {{"token_type", "Bearer"}, {"access_token", accessToken}, {"refresh_token", refreshToken}, {"expires_in", expiresIn}}.ToJsonString(), Nothing)
    End Function
End Class
