Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading


''' <summary>
''' Holds the whole worker in one module: command dispatch, the timed run loop, the three sync
''' phases (companies, then invoices, then credit notes) and the JSON helpers they share. The only
''' state kept between calls is the stop flag below. Every repository and HTTP client is created
''' fresh inside the method that uses it.
''' </summary>
Module Program

  ''' <summary>
  ''' Only the Ctrl+C handler sets this, and RunLoop polls it. A stop therefore takes effect at the
  ''' next 5-second poll, or after the current run has finished, and never interrupts a run.
  ''' </summary>
  Private _stopRequested As Boolean = False

  ''' <summary>
  ''' The first argument is lower-cased and defaults to run when absent. A missing connection string
  ''' ends every command before dispatch, including the two auth commands.
  ''' </summary>
  Sub Main(args As String())

    Dim asm = GetType(SqlConnection).Assembly
    Console.WriteLine("SqlClient: " & asm.FullName)

    Dim loc As String = ""
    ' Reading Location is wrapped in Try so that any failure falls back to the empty case and
    ' prints the base directory instead.
    Try
      loc = asm.Location
    Catch
      loc = ""
    End Try

    If String.IsNullOrWhiteSpace(loc) Then
      Console.WriteLine("Location: <empty> (single-file / embedded assembly)")
      Console.WriteLine("BaseDir: " & AppContext.BaseDirectory)
    Else
      Console.WriteLine("Location: " & loc)
      ' FileInfo is only built when a real path came back, so an empty location never reaches it.
      Dim fi As New FileInfo(loc)
      Console.WriteLine("SqlClient file size: " & fi.Length & " bytes")
    End If

    Dim config = BuildConfig()

    ' The handler is registered before dispatch, so Ctrl+C during run sets the stop flag instead
    ' of ending the process.
    AddHandler Console.CancelKeyPress, AddressOf OnCancelKeyPress

    Dim connStr = config.GetConnectionString("SellsyDb")
    If String.IsNullOrWhiteSpace(connStr) Then
      Console.WriteLine("Connection string SellsyDb manquante dans appsettings.json")
      Exit Sub
    End If

    ' For example, "AUTH-URL" becomes "auth-url", and no arguments at all selects the scheduled
    ' run.
    Dim cmd = If(args IsNot Nothing AndAlso args.Length > 0, args(0).ToLowerInvariant(), "run")

    Select Case cmd

      Case "auth-url"
        CmdAuthUrl(config, connStr)

      Case "auth-exchange"
        ' The code must be given as one token, e.g. --code=abc123, which yields "abc123". A bare
        ' --code followed by a separate value is not found.
        Dim code = GetArgValue(args, "--code")
        If String.IsNullOrWhiteSpace(code) Then
          Console.WriteLine("Usage: SellsyWorker.exe auth-exchange --code=XXXX")
          Exit Sub
        End If
        CmdAuthExchange(config, connStr, code)

      Case "run"
        ' The interval must be present and numeric. Integer.Parse throws on a missing or
        ' non-numeric value, which ends the process before any run. A value of 15 gives a
        ' 15-minute pause between runs.
        Dim minutesStr = config("Worker:IntervalMinutes")
        Dim minutes As Integer = Integer.Parse(minutesStr)
        RunLoop(connStr, config, TimeSpan.FromMinutes(minutes))

      Case Else
        Console.WriteLine("Commandes disponibles :")
        Console.WriteLine("  SellsyWorker.exe run")
        Console.WriteLine("  SellsyWorker.exe auth-url")
        Console.WriteLine("  SellsyWorker.exe auth-exchange --code=XXXX")

    End Select

  End Sub

  ''' <summary>
  ''' The file is read from the current working directory, not the executable's folder. Passing
  ''' optional=False makes a missing file throw, and reloadOnChange=False fixes the values for the
  ''' life of the process.
  ''' </summary>
  Private Function BuildConfig() As IConfiguration
    Return New ConfigurationBuilder().SetBasePath(Directory.GetCurrentDirectory()).AddJsonFile("appsettings.json", False, False).Build()
  End Function

  ''' <summary>
  ''' One run happens immediately, then the loop waits in 5-second slices until the interval has
  ''' passed. For example, 15 minutes is 180 slices. The wait starts after a run ends, so start
  ''' times drift by each run's duration.
  ''' </summary>
  Private Sub RunLoop(connStr As String, config As IConfiguration, interval As TimeSpan)

    ExecuteOneRun(connStr, config)

    While Not _stopRequested
      Dim slept As TimeSpan = TimeSpan.Zero
      While slept < interval AndAlso Not _stopRequested
        Thread.Sleep(TimeSpan.FromSeconds(5))
        slept = slept.Add(TimeSpan.FromSeconds(5))
      End While

      ' A stop requested during the wait skips the next run entirely.
      If _stopRequested Then Exit While

      ExecuteOneRun(connStr, config)
    End While

  End Sub

  ''' <summary>
  ''' Each run gets its own GUID, which ties the run row to every API log row written during it. The
  ''' steps run in a fixed order: record the start, take the global lock, load and refresh the
  ''' token, then sync companies, invoices and credit notes. Any exception is stored as ERROR
  ''' against the run and swallowed, so RunLoop keeps going.
  ''' </summary>
  Private Sub ExecuteOneRun(connStr As String, config As IConfiguration)

    Dim runId As Guid = Guid.NewGuid()

    LogInfo("===== SELL SYNC START =====")
    LogInfo($"RunId = {runId}")

    Try

      ' 1) Logging
      Dim runRepo As New RunRepository(connStr)

      ' The start row is written before the lock attempt, so even a skipped run leaves a trace
      ' under its runId.
      runRepo.InsertRunStarted(runId, Environment.MachineName, Environment.UserName)

      ' 2) Lock global
      Dim lock As New SqlAppLock(connStr)

      ' A wait argument of 0 is passed, and a Nothing result ends the run as SKIPPED. All sync
      ' work sits inside this Using, so the returned object stays alive for the whole sync. It is
      ' disposed at End Using, including when an exception leaves the block.
      Using lockConn = lock.TryAcquire("SELLSY_SYNC_GLOBAL_LOCK", 0)

        If lockConn Is Nothing Then
          runRepo.MarkRunEnded(runId, "SKIPPED", "Lock global déjà détenu.")
          Exit Sub
        End If

        ' 3) Token SSM
        Dim tokenRepo As New TokenRepository(connStr)
        ' A token must already have been stored by auth-exchange. Without one, the run ends with
        ' ERROR before any API call.
        Dim token = tokenRepo.LoadToken()
        If token Is Nothing OrElse String.IsNullOrWhiteSpace(token.AccessToken) Then
          runRepo.MarkRunEnded(runId, "ERROR", "Aucun token Sellsy en base.")
          Exit Sub
        End If
        ' The same token can come back unchanged when a refresh is impossible or fails. The
        ' following check therefore only catches an empty access token, not an expired one.
        token = EnsureValidToken(config, tokenRepo, token)

        If token Is Nothing OrElse String.IsNullOrWhiteSpace(token.AccessToken) Then
          runRepo.MarkRunEnded(runId, "ERROR", "Token Sellsy introuvable ou expiré.")
          Exit Sub
        End If

        '------------------------COMPANIES-------------------------

        Dim companiesUrl = config("Sellsy:CompaniesGetUrl")

        If String.IsNullOrWhiteSpace(companiesUrl) Then
          runRepo.MarkRunEnded(runId, "ERROR", "Sellsy:CompaniesGetUrl manquant.")
          Exit Sub
        End If

        'Call TLS
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        runRepo.MarkRunEnded(runId, "INFO", "START SyncCompanies")

        'Call SyncCompany
        SyncCompaniesToStaging(runId, connStr, config, token.AccessToken)

        '------------------------INVOICES-------------------------

        ' -> Invoices initial load (full) + logs dans SellsyApiLog
        runRepo.MarkRunEnded(runId, "INFO", "START SyncInvoices")
        ' Invoices and credit notes use the access token obtained at the start of the run; no
        ' refresh happens between phases.
        SyncInvoicesInitial(runId, connStr, token.AccessToken)

        '------------------------CREDITNOTES-------------------------

        ' -> Credit notes initial load (full) + logs dans SellsyApiLog
        runRepo.MarkRunEnded(runId, "INFO", "START SyncCreditNotes")
        SyncCreditNotesInitial(runId, connStr, token.AccessToken)

        runRepo.MarkRunEnded(runId, "SUCCESS", "Run terminé avec succès")
        LogInfo("Run terminé avec succès")

      End Using

    Catch ex As Exception

      ' A new repository is created here because runRepo is scoped inside the Try block. The full
      ' exception text, including the stack, is stored.
      Dim runRepoErr As New RunRepository(connStr)
      runRepoErr.MarkRunEnded(runId, "ERROR", ex.ToString())

      Console.WriteLine(ex.ToString())
      LogError(ex.ToString())

    End Try

  End Sub

  ''' <summary>
  ''' Runs the first half of the PKCE sign-in. It creates a random state and verifier, derives the
  ''' S256 challenge, and saves the verifier in the database. The later auth-exchange command, a
  ''' separate process, can read it from there. The printed URL is then opened by the operator.
  ''' </summary>
  Private Sub CmdAuthUrl(config As IConfiguration, connStr As String)

    Dim clientId = config("Sellsy:ClientId")
    Dim redirectUri = config("Sellsy:RedirectUri")
    Dim scopes = config("Sellsy:Scopes")

    ' The "N" format gives 32 hex digits with no hyphens.
    Dim state = Guid.NewGuid().ToString("N")
    Dim verifier = Pkce.GenerateCodeVerifier()
    Dim challenge = Pkce.ComputeCodeChallengeS256(verifier)

    ' 1) Sauver le verifier en DB
    Dim pkceRepo As New PkceRepository(connStr)
    pkceRepo.Save(verifier, state)

    ' 2) Construire URL
    Dim oauth As New SellsyOAuthClient()
    Dim url = oauth.BuildAuthorizeUrl(clientId, redirectUri, scopes, state, challenge)

    Console.WriteLine(url)

  End Sub

  ''' <summary>
  ''' Runs the second half of the sign-in. The code pasted from the redirect is paired with the most
  ''' recently saved verifier, so only the latest auth-url run can be completed. Errors print only
  ''' their message, and nothing is stored.
  ''' </summary>
  Private Sub CmdAuthExchange(config As IConfiguration, connStr As String, code As String)

    ' 1) Récupérer le verifier
    Dim pkceRepo As New PkceRepository(connStr)
    Dim latest = pkceRepo.LoadLatest()

    If String.IsNullOrWhiteSpace(latest.CodeVerifier) Then
      Console.WriteLine("PKCE verifier introuvable. Relance auth-url et recommence.")
      Exit Sub
    End If

    ' 2) Exchange code->token
    Dim oauth As New SellsyOAuthClient()

    Try
      Dim res = oauth.ExchangeCodeAsync(
          config("Sellsy:ClientId"),
          config("Sellsy:ClientSecret"),
          config("Sellsy:RedirectUri"),
          code,
          latest.CodeVerifier
      ).GetAwaiter().GetResult()

      ' 3) Sauvegarder token en DB
      Dim tokenRepo As New TokenRepository(connStr)
      ' The stored token is replaced here, and the next scheduled run loads it.
      tokenRepo.UpsertToken(res.accessToken, res.refreshToken, res.expiresAtUtc)

      Console.WriteLine("Token Sellsy enregistré en base.")

    Catch ex As Exception
      Console.WriteLine("Erreur auth-exchange :")
      Console.WriteLine(ex.Message)
    End Try

  End Sub

  Private Sub OnCancelKeyPress(sender As Object, e As ConsoleCancelEventArgs)
    _stopRequested = True
    ' Cancelling the default action keeps the process alive, so the current run can finish before
    ' the loop exits.
    e.Cancel = True
  End Sub

  ''' <summary>
  ''' Matches key followed by "=" as a case-insensitive prefix, and the first match wins. For
  ''' example, "--CODE=xyz" with key "--code" gives "xyz". Nothing comes back when no argument
  ''' matches, which Main reports as usage.
  ''' </summary>
  Private Function GetArgValue(args As String(), key As String) As String
    For Each a In args
      If a.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then
        Return a.Substring((key & "=").Length)
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Pages through the companies GET endpoint 100 at a time, following the offset the API returns.
  ''' Each response body is logged, and each company is upserted into staging. A non-success status
  ''' throws, which aborts the whole run, so invoices and credit notes are not fetched.
  ''' </summary>
  Private Sub SyncCompaniesToStaging(runId As Guid, connStr As String, config As IConfiguration, accessToken As String)

    ' Dépendances
    Dim apiLog As New ApiLogRepository(connStr)
    Dim staging As New SellsyCompanyStagingRepository(connStr)
    Dim http As New SellsyHttpClient()

    Dim companiesUrl As String = config("Sellsy:CompaniesGetUrl")

    If String.IsNullOrWhiteSpace(companiesUrl) Then
      Throw New InvalidOperationException("Sellsy:CompaniesGetUrl manquant.")
    End If

    LogInfo("Récupération des clients ")

    ' Pagination robuste
    Dim limit As Integer = 100
    ' Nothing on the first page, so the first URL carries no offset.
    Dim offset As String = Nothing   ' Ici montre que la API retourne un offset string.

    ' Garde-fous (évite de boucler si jamais)
    Dim maxPages As Integer = 2000      ' “large” (tu as 1500)
    Dim pageCount As Integer = 0

    While True

      pageCount += 1
      ' The cap of 2000 pages allows up to 200,000 companies at 100 per page. It stops a loop
      ' where the API keeps returning a usable offset forever.
      If pageCount > maxPages Then
        Throw New InvalidOperationException("Pagination abort (maxPages atteint).")
      End If

      ' 1) Build url
      Dim fullUrl As String = SellsyUrlBuilder.BuildCompaniesUrl(companiesUrl, limit, offset)

      ' 2) Call API
      Dim resp As HttpResponseMessage = http.GetAsync(fullUrl, accessToken).GetAwaiter().GetResult()
      Dim body As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()

      ' 3) Log API
      apiLog.InsertApiLog(runId, "Company", Nothing, "GET", fullUrl, CInt(resp.StatusCode), Nothing, body, Nothing)

      ' Parsing happens only for successful responses, so an error body never reaches
      ' JsonDocument.Parse.
      If Not resp.IsSuccessStatusCode Then
        ' stop + message (log déjà fait plus haut si tu l’as, sinon on le voit dans SellsyApiLog)
        Throw New InvalidOperationException($"Sellsy companies failed HTTP {CInt(resp.StatusCode)} (voir SellsyApiLog).")
      End If

      ' 4) Parse + extraction
      Dim parsed = ParseAndUpsertCompanies(body, staging)

      Dim itemsCount As Integer = parsed.count
      Dim nextOffset As String = parsed.offset

      ' Stop si pas d’items
      If itemsCount <= 0 Then
        Exit While
      End If

      ' stop si on a tout lu (par ex. count=0 ou offset null)
      If String.IsNullOrWhiteSpace(nextOffset) Then
        Exit While
      End If

      ' (optionnel) stop si itemsCount < limit => dernière page
      If itemsCount < limit Then
        Exit While
      End If

      offset = nextOffset
      'END WHILE---------------------
    End While

  End Sub

  ''' <summary>
  ''' Upserts each item of data that has a usable id while it walks the array. It returns how many
  ''' were upserted and the next offset. A body without a data array returns (0, Nothing), which the
  ''' caller treats as the end. Each item's raw JSON is stored alongside its extracted fields.
  ''' </summary>
  Private Function ParseAndUpsertCompanies(jsonBody As String, stagingRepo As SellsyCompanyStagingRepository) As (count As Integer, offset As String)

    Using doc As JsonDocument = JsonDocument.Parse(jsonBody)

      Dim root = doc.RootElement

      ' Récupère la liste "data" qui contient tous les clients
      Dim dataEl As JsonElement
      If Not TryGetProp(root, "data", dataEl) OrElse dataEl.ValueKind <> JsonValueKind.Array Then
        Return (0, Nothing)
      End If

      Dim cnt As Integer = 0

      ' Parcours des items
      For Each itemEl In dataEl.EnumerateArray()

        Dim sellsyId As String = GetIdAsStringSafe(itemEl, "id")
        If String.IsNullOrWhiteSpace(sellsyId) Then Continue For

        cnt += 1

        Dim name As String = GetStringSafe(itemEl, "name")
        Dim type As String = GetStringSafe(itemEl, "type")
        Dim email As String = GetStringSafe(itemEl, "email")
        Dim phone As String = GetStringSafe(itemEl, "phone_number")
        Dim mobile As String = GetStringSafe(itemEl, "mobile_number")
        Dim website As String = GetStringSafe(itemEl, "website")

        Dim isArchived As Boolean? = Nothing
        Dim isArchivedEl As JsonElement
        ' is_archived is filled only from a real JSON boolean. A string such as "true" leaves it
        ' Nothing, unlike GetBooleanSafe, which accepts strings.
        If TryGetProp(itemEl, "is_archived", isArchivedEl) AndAlso
             (isArchivedEl.ValueKind = JsonValueKind.True OrElse isArchivedEl.ValueKind = JsonValueKind.False) Then
          isArchived = isArchivedEl.GetBoolean()
        End If

        ' Nothing when created is missing or does not parse; otherwise the parsed value, converted
        ' when it carries an offset, is tagged as UTC.
        Dim sellsyCreated As DateTime? = GetDateTimeUtcSafe(itemEl, "created")

        stagingRepo.UpsertCompany(
            sellsyId,
            type,
            name,
            email,
            phone,
            mobile,
            website,
            isArchived,
            sellsyCreated,
            itemEl.GetRawText()
        )

      Next

      ' Gestion de l'offset (soit null, soit int64, soit string, soit "")

      Dim nextOffset As String = Nothing

      Dim paginationEl As JsonElement
      Dim offsetEl As JsonElement

      ' A numeric offset becomes its decimal text, e.g. 100 becomes "100", and a string cursor
      ' passes through unchanged. A null, missing or other-kind offset leaves Nothing, which makes
      ' the caller stop.
      If TryGetProp(root, "pagination", paginationEl) AndAlso TryGetProp(paginationEl, "offset", offsetEl) Then

        If offsetEl.ValueKind = JsonValueKind.Number Then
          Dim li As Long
          If offsetEl.TryGetInt64(li) Then nextOffset = li.ToString()

        ElseIf offsetEl.ValueKind = JsonValueKind.String Then
          ' cas du POST (string cursor)
          nextOffset = offsetEl.GetString()

        End If

      End If

      Return (cnt, nextOffset)

    End Using

  End Function

  ''' <summary>
  ''' Fetches in two levels. The POST search returns only ids per page, and each id that
  ''' ShouldFetchDetails accepts is then fetched and upserted one by one. A failed search throws and
  ''' aborts the run. A failed detail call is only logged and the loop moves to the next id.
  ''' </summary>
  Private Sub SyncInvoicesInitial(runId As Guid, connStr As String, accessToken As String)

    ' A) Dépendances

    Dim apiLog As New ApiLogRepository(connStr)
    Dim staging As New SellsyInvoiceStagingRepository(connStr)
    Dim http As New SellsyHttpClient()
    Dim limit As Integer = 100
    Dim offset As String = Nothing
    Dim pageCount As Integer = 0
    Dim maxPages As Integer = 50000

    ' B) Conf incremental
    Dim filters As New SellsyInvoiceStagingQueries(connStr)

    LogInfo("Début récupération FACTURES (initial load)")

    ' C) Boucle de recherche (payload fixe, NE PAS construire autrement)
    Dim searchJson As String =
            "{" & ControlChars.NewLine &
            "  ""filters"": {}," & ControlChars.NewLine &
            "  ""order"": {" & ControlChars.NewLine &
            "    ""field"": ""created""," & ControlChars.NewLine &
            "    ""direction"": ""asc""" & ControlChars.NewLine &
            "  }" & ControlChars.NewLine &
          "}"

    While True

      pageCount += 1

      LogInfo($"[Invoices] Page {pageCount} | offset={If(offset, "<null>")}")

      ' The cap of 50,000 pages allows up to 5,000,000 ids at 100 per page.
      If pageCount > maxPages Then
        Throw New InvalidOperationException("Invoices search: maxPages atteint.")
      End If

      'Creation de l'url + page suivante
      Dim url As String = SellsyDocumentUrlBuilder.BuildSearchUrl(
              SellsyDocumentUrlBuilder.InvoicesSearchUrl(),
              limit,
              offset)

      'Call API---
      Dim resp = http.PostJsonAsync(url, accessToken, searchJson).GetAwaiter().GetResult()
      Dim body = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()

      If String.IsNullOrWhiteSpace(url) Then
        Throw New InvalidOperationException("InvoicesSearchUrl est vide ou NULL")
      End If

      'Create Log API-----
      apiLog.InsertApiLog(runId, "InvoiceSearch", Nothing, "POST", url, CInt(resp.StatusCode), Nothing, body, Nothing)

      'Check API status = 200
      If Not resp.IsSuccessStatusCode Then
        Throw New InvalidOperationException($"Invoices search failed HTTP {CInt(resp.StatusCode)} (voir SellsyApiLog).")
      End If

      Dim parsed = ParseIdsAndOffset(body)

      Dim ids = parsed.ids
      Dim nextOffset = parsed.offset
      Dim returned = parsed.returned

      LogInfo($"[Invoices] {ids.Count} IDs récupérés sur cette page")

      ' On stop quand count=0 ou quand on reçoit aucun ID
      If returned <= 0 OrElse ids.Count = 0 Then Exit While

      For Each id In ids

        ' The decision is made per id before any request, so rejected ids cost no detail call.
        If Not filters.ShouldFetchDetails(id) Then Continue For

        'e) On lance les calls API
        Dim invUrl As String = SellsyDocumentUrlBuilder.InvoiceGetUrl(id)
        Dim invResp = http.GetAsync(invUrl, accessToken).GetAwaiter().GetResult()
        Dim invBody = invResp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        apiLog.InsertApiLog(runId, "Invoice", id, "GET", invUrl, CInt(invResp.StatusCode), Nothing, invBody, Nothing)
        'Check API status = 200
        If invResp.IsSuccessStatusCode Then
          UpsertInvoiceFromDetailJson(staging, invBody)
          ' The pause follows only successful detail calls. For example, 100 successful ids add at
          ' least 20 seconds to a page, while failed calls move on at once.
          Thread.Sleep(200)
        End If
      Next

      ' Ends on a missing next offset or when fewer than 100 usable ids came back.
      If String.IsNullOrWhiteSpace(nextOffset) OrElse returned < limit Then Exit While
      offset = nextOffset

    End While

    LogInfo("Fin récupération FACTURES")
  End Sub

  ''' <summary>
  ''' Mirrors the invoice sync, but every id returned by the search gets a detail call with no
  ''' per-id filter, and pages are not logged to the console. A failed search throws, while failed
  ''' detail calls are only logged.
  ''' </summary>
  Private Sub SyncCreditNotesInitial(runId As Guid, connStr As String, accessToken As String)
    Dim apiLog As New ApiLogRepository(connStr)
    Dim staging As New SellsyCreditNoteStagingRepository(connStr)

    Dim http As New SellsyHttpClient()
    Dim limit As Integer = 100
    Dim offset As String = Nothing
    Dim pageCount As Integer = 0
    Dim maxPages As Integer = 50000


    Dim searchJson As String =
        "{" & ControlChars.NewLine &
        "  ""filters"": {}," & ControlChars.NewLine &
        "  ""order"": {" & ControlChars.NewLine &
        "    ""field"": ""created""," & ControlChars.NewLine &
        "    ""direction"": ""asc""" & ControlChars.NewLine &
        "  }" & ControlChars.NewLine &
    "}"

    While True

      pageCount += 1
      If pageCount > maxPages Then Throw New InvalidOperationException("Credit notes search: maxPages atteint.")

      Dim url As String = SellsyDocumentUrlBuilder.BuildSearchUrl(
            SellsyDocumentUrlBuilder.CreditNotesSearchUrl(),
            limit,
            offset)

      Dim resp = http.PostJsonAsync(url, accessToken, searchJson).GetAwaiter().GetResult()
      Dim body = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
      apiLog.InsertApiLog(runId, "CreditNoteSearch", Nothing, "POST", url, CInt(resp.StatusCode), Nothing, body, Nothing)

      If Not resp.IsSuccessStatusCode Then
        Throw New InvalidOperationException($"Credit notes search failed HTTP {CInt(resp.StatusCode)} (voir SellsyApiLog).")
      End If

      Dim parsed = ParseIdsAndOffset(body)

      Dim ids = parsed.ids
      Dim nextOffset = parsed.offset
      Dim returned = parsed.returned

      If returned <= 0 OrElse ids.Count = 0 Then Exit While

      For Each id In ids
        Dim detailUrl = SellsyDocumentUrlBuilder.CreditNoteGetUrl(id)
        Dim detailResp = http.GetAsync(detailUrl, accessToken).GetAwaiter().GetResult()
        Dim detailBody = detailResp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        apiLog.InsertApiLog(runId, "CreditNote", id, "GET", detailUrl, CInt(detailResp.StatusCode), Nothing, detailBody, Nothing)

        If detailResp.IsSuccessStatusCode Then
          UpsertCreditNoteFromDetailJson(staging, detailBody)
          Thread.Sleep(200)
        End If

      Next

      If String.IsNullOrWhiteSpace(nextOffset) OrElse returned < limit Then Exit While
      offset = nextOffset

    End While

  End Sub

  ''' <summary>
  ''' For example, {"public_link":{"url":"x"}} gives "x". The result is Nothing when the outer
  ''' property is missing or is not an object.
  ''' </summary>
  Private Function GetNestedStringSafe(obj As JsonElement, prop As String, nestedProp As String) As String
    Dim el As JsonElement
    If Not TryGetProp(obj, prop, el) Then Return Nothing
    If el.ValueKind <> JsonValueKind.Object Then Return Nothing
    Return GetStringSafe(el, nestedProp)
  End Function

  ''' <summary>
  ''' The string is parsed with its offset and converted to UTC, e.g. 10:00+01:00 becomes 09:00 UTC.
  ''' A string without an offset is read as local time.
  ''' </summary>
  Private Function GetDateTimeOffsetUtcSafe(obj As JsonElement, prop As String) As DateTime?
    Dim s = GetStringSafe(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim dto As DateTimeOffset
    If DateTimeOffset.TryParse(s, dto) Then Return dto.UtcDateTime
    Return Nothing
  End Function

  ''' <summary>
  ''' Collects the ids from data: numbers become decimal text, strings stay as they are, and
  ''' anything else is skipped. It also reads the next offset. returned is always ids.Count, so a
  ''' page whose items all lack ids reads as empty. A numeric offset beyond Int64 returns a Nothing
  ''' offset.
  ''' </summary>
  Private Function ParseIdsAndOffset(jsonBody As String) As (ids As List(Of String), offset As String, returned As Integer)
    Dim ids As New List(Of String)
    Dim nextOffset As String = Nothing

    Using doc = JsonDocument.Parse(jsonBody)
      Dim root = doc.RootElement

      Dim dataEl As JsonElement
      If TryGetProp(root, "data", dataEl) AndAlso dataEl.ValueKind = JsonValueKind.Array Then
        For Each itEl In dataEl.EnumerateArray()
          Dim id = GetIdAsStringSafe(itEl, "id")
          If Not String.IsNullOrWhiteSpace(id) Then ids.Add(id)
        Next
      End If

      Dim pageEl As JsonElement
      Dim offsetEl As JsonElement
      If TryGetProp(root, "pagination", pageEl) AndAlso TryGetProp(pageEl, "offset", offsetEl) Then
        If offsetEl.ValueKind = JsonValueKind.Number Then
          Dim li As Long
          If offsetEl.TryGetInt64(li) Then nextOffset = li.ToString() Else Return (ids, Nothing, ids.Count)
        ElseIf offsetEl.ValueKind = JsonValueKind.String Then
          nextOffset = offsetEl.GetString()
        End If
      End If
    End Using

    Return (ids, nextOffset, ids.Count)
  End Function

  ''' <summary>
  ''' Maps one invoice detail body onto the staging columns and stores the full body as well. A body
  ''' without a usable id is ignored without any error.
  ''' </summary>
  Private Sub UpsertInvoiceFromDetailJson(repo As SellsyInvoiceStagingRepository, detailJson As String)

    Using doc = JsonDocument.Parse(detailJson)
      Dim root = doc.RootElement

      Dim sellsyId = GetIdAsStringSafe(root, "id")
      If String.IsNullOrWhiteSpace(sellsyId) Then Return

      Dim documentNumber = GetStringSafe(root, "number")
      Dim status = GetStringSafe(root, "status")
      Dim invoiceDate = GetDateSafe(root, "date")
      Dim dueDate = GetDateSafe(root, "due_date")
      Dim sellsyCreated = GetDateTimeOffsetUtcSafe(root, "created") ' datetime2

      ' Flag acompte => ta DB stocke is_deposit (bit). Fallback sur is_down_payment si présent ailleurs.
      Dim isDeposit = GetBooleanSafe(root, "is_deposit")
      If Not isDeposit.HasValue Then isDeposit = GetBooleanSafe(root, "is_down_payment")
      If Not isDeposit.HasValue Then
        Dim t = GetStringSafe(root, "type")
        If Not String.IsNullOrWhiteSpace(t) Then
          Select Case t.Trim().ToLowerInvariant()
            Case "deposit", "down_payment", "acompte" : isDeposit = True
            Case "standard", "final" : isDeposit = False
          End Select
        End If
      End If

      Dim totalWithoutTax As Decimal?, totalWithTax As Decimal?
      ' Totals come back as (excluding tax, including tax); Nothing when amounts are missing or
      ' unparseable.
      Dim totals = GetTotals(root)
      totalWithoutTax = totals.Item1
      totalWithTax = totals.Item2
      Dim currency As String = GetStringSafe(root, "currency")
      Dim publicLinkUrl As String = GetNestedStringSafe(root, "public_link", "url")
      Dim pdfLink As String = GetStringSafe(root, "pdf_link")
      Dim companyId As String = Nothing
      Dim relEl As JsonElement
      ' The first related entry whose type is company, compared case-insensitively, wins.
      ' companyId stays Nothing when there is no such entry.
      If TryGetProp(root, "related", relEl) AndAlso relEl.ValueKind = JsonValueKind.Array Then
        For Each rel In relEl.EnumerateArray()
          If String.Equals(GetStringSafe(rel, "type"), "company", StringComparison.OrdinalIgnoreCase) Then
            companyId = GetIdAsStringSafe(rel, "id")
            Exit For
          End If
        Next
      End If
      Dim companyName As String = GetStringSafe(root, "company_name")
      Dim companyReference As String = GetStringSafe(root, "company_reference")
      ' The arguments follow UpsertInvoice's parameter order, which puts the tax-inclusive total
      ' before the exclusive one, the reverse of GetTotals' tuple.
      repo.UpsertInvoice(
              sellsyId,
              documentNumber,
              status,
              invoiceDate,
              dueDate,
              sellsyCreated,
              isDeposit,
              currency,
              totalWithTax,
              totalWithoutTax,
              companyId,
              companyName,
              companyReference,
              pdfLink,
              publicLinkUrl,
              detailJson)

    End Using

  End Sub

  ''' <summary>
  ''' Same mapping as for invoices, without a due date or deposit flag. The document's date goes
  ''' into the docDate argument.
  ''' </summary>
  Private Sub UpsertCreditNoteFromDetailJson(repo As SellsyCreditNoteStagingRepository, detailJson As String)

    Using doc = JsonDocument.Parse(detailJson)
      Dim root = doc.RootElement

      Dim sellsyId = GetIdAsStringSafe(root, "id")
      If String.IsNullOrWhiteSpace(sellsyId) Then Return

      Dim documentNumber = GetStringSafe(root, "number")
      Dim status = GetStringSafe(root, "status")
      Dim docDate = GetDateSafe(root, "date")
      Dim sellsyCreated = GetDateTimeOffsetUtcSafe(root, "created")

      Dim totalWithoutTax As Decimal?, totalWithTax As Decimal?
      Dim totals = GetTotals(root)
      totalWithoutTax = totals.Item1
      totalWithTax = totals.Item2
      Dim currency As String = GetStringSafe(root, "currency")
      Dim publicLinkUrl As String = GetNestedStringSafe(root, "public_link", "url")
      Dim pdfLink As String = GetStringSafe(root, "pdf_link")
      Dim companyId As String = Nothing

      Dim relEl As JsonElement
      If TryGetProp(root, "related", relEl) AndAlso relEl.ValueKind = JsonValueKind.Array Then
        For Each rel In relEl.EnumerateArray()
          If String.Equals(GetStringSafe(rel, "type"), "company", StringComparison.OrdinalIgnoreCase) Then
            companyId = GetIdAsStringSafe(rel, "id")
            Exit For
          End If
        Next
      End If

      Dim companyName As String = GetStringSafe(root, "company_name")
      Dim companyReference As String = GetStringSafe(root, "company_reference")

      repo.UpsertCreditNote(
              sellsyId,
              documentNumber,
              status,
              docDate,
              sellsyCreated,
              currency,
              totalWithTax,
              totalWithoutTax,
              companyId,
              companyName,
              companyReference,
              pdfLink,
              publicLinkUrl,
              detailJson)
    End Using

  End Sub

  'PARSE PERSONNALISE---------------------------------------------

  ' ROUTINE UTILITAIRES POUR EXTRACTION JSON

  Private Function GetString(obj As JsonElement, prop As String) As String
    ' Returns a value only for a JSON string property on an object; every other kind gives
    ' Nothing.
    If obj.ValueKind <> JsonValueKind.Object Then Return Nothing
    If Not obj.TryGetProperty(prop, Nothing) Then Return Nothing

    Dim el As JsonElement = obj.GetProperty(prop)

    If el.ValueKind = JsonValueKind.String Then Return el.GetString()
    Return Nothing
  End Function

  ''' <summary>
  ''' Numbers go through GetInt32, so a numeric id outside Int32 range throws here, whereas
  ''' GetIdAsStringSafe returns Nothing in that case.
  ''' </summary>
  Private Function GetIdAsString(obj As JsonElement, prop As String) As String
    If obj.ValueKind <> JsonValueKind.Object Then Return Nothing
    If Not obj.TryGetProperty(prop, Nothing) Then Return Nothing

    Dim el As JsonElement = obj.GetProperty(prop)

    If el.ValueKind = JsonValueKind.Number Then Return el.GetInt32().ToString()
    If el.ValueKind = JsonValueKind.String Then Return el.GetString()
    Return Nothing
  End Function

  ''' <summary>
  ''' Parsed with the current culture, and only the date part is kept.
  ''' </summary>
  Private Function GetDate(obj As JsonElement, prop As String) As DateTime?
    Dim s = GetString(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim d As DateTime
    If DateTime.TryParse(s, d) Then Return d.Date
    Return Nothing
  End Function

  ''' <summary>
  ''' Parsed with the current culture and tagged as UTC without any conversion.
  ''' </summary>
  Private Function GetDateTime(obj As JsonElement, prop As String) As DateTime?
    Dim s = GetString(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim d As DateTime
    If DateTime.TryParse(s, d) Then Return DateTime.SpecifyKind(d, DateTimeKind.Utc)
    Return Nothing
  End Function

  ''' <summary>
  ''' Both values are Nothing when amounts is missing or not an object. Because
  ''' GetDecimalInvariantSafe reads strings only, an amount given as a JSON number also comes back
  ''' as Nothing.
  ''' </summary>
  Private Function GetTotals(root As JsonElement) As (Decimal?, Decimal?)
    Dim ht As Decimal? = Nothing
    Dim ttc As Decimal? = Nothing

    Dim amountsEl As JsonElement
    If TryGetProp(root, "amounts", amountsEl) AndAlso amountsEl.ValueKind = JsonValueKind.Object Then
      ht = GetDecimalInvariantSafe(amountsEl, "total_excl_tax")
      ttc = GetDecimalInvariantSafe(amountsEl, "total_incl_tax")
    End If

    Return (ht, ttc)
  End Function

  ''' <summary>
  ''' The kind is checked first because TryGetProperty throws InvalidOperationException on
  ''' non-object elements. This lets callers pass array items or nested values without checking
  ''' them.
  ''' </summary>
  Private Function TryGetProp(obj As JsonElement, prop As String, ByRef value As JsonElement) As Boolean
    If obj.ValueKind <> JsonValueKind.Object Then Return False
    Return obj.TryGetProperty(prop, value)
  End Function

  Private Function GetStringSafe(obj As JsonElement, prop As String) As String
    Dim el As JsonElement
    If Not TryGetProp(obj, prop, el) Then Return Nothing
    If el.ValueKind = JsonValueKind.String Then Return el.GetString()
    Return Nothing
  End Function

  ''' <summary>
  ''' For example, 12345 gives "12345", while 1.5 or a number beyond Int64 gives Nothing. Strings
  ''' are returned unchanged.
  ''' </summary>
  Private Function GetIdAsStringSafe(obj As JsonElement, prop As String) As String
    Dim el As JsonElement
    If Not TryGetProp(obj, prop, el) Then Return Nothing

    If el.ValueKind = JsonValueKind.Number Then
      Dim li As Long
      If el.TryGetInt64(li) Then Return li.ToString()
      Return Nothing ' MAJ 16/12/2025 correction bug
    End If

    If el.ValueKind = JsonValueKind.String Then Return el.GetString()
    Return Nothing
  End Function

  ''' <summary>
  ''' Uses the current culture; any time part is dropped, e.g. a value at 23:30 keeps only its day.
  ''' </summary>
  Private Function GetDateSafe(obj As JsonElement, prop As String) As DateTime?
    Dim s = GetStringSafe(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim d As DateTime
    If DateTime.TryParse(s, d) Then Return d.Date
    Return Nothing

  End Function

  ''' <summary>
  ''' A string with an offset is converted to UTC, like in GetDateTimeOffsetUtcSafe. Without one,
  ''' there is no conversion: the parsed clock time is kept and only its kind is set to UTC.
  ''' </summary>
  Private Function GetDateTimeUtcSafe(obj As JsonElement, prop As String) As DateTime?
    Dim s = GetStringSafe(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim d As DateTime
    If DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AdjustToUniversal, d) Then Return DateTime.SpecifyKind(d, DateTimeKind.Utc)
    Return Nothing

  End Function

  ''' <summary>
  ''' Uses NumberStyles.Any with the invariant culture, so "1234.50" gives 1234.50. Group commas are
  ''' accepted, so "12,5" reads as 125 rather than 12.5.
  ''' </summary>
  Private Function GetDecimalInvariantSafe(obj As JsonElement, prop As String) As Decimal?
    Dim s = GetStringSafe(obj, prop)
    If String.IsNullOrWhiteSpace(s) Then Return Nothing

    Dim d As Decimal
    If Decimal.TryParse(
            s,
            NumberStyles.Any,
            CultureInfo.InvariantCulture,
            d) Then
      Return d
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Any non-zero integer counts as True, e.g. 2 gives True. Boolean.TryParse accepts "True" or
  ''' "false" in any case, while an unrecognized string such as "yes" gives Nothing.
  ''' </summary>
  Private Function GetBooleanSafe(obj As JsonElement, prop As String) As Boolean?
    Dim el As JsonElement
    If Not TryGetProp(obj, prop, el) Then Return Nothing

    ' bool natif
    If el.ValueKind = JsonValueKind.True OrElse el.ValueKind = JsonValueKind.False Then
      Return el.GetBoolean()
    End If

    ' number: 1/0 (ou autre)
    Dim li As Long
    If el.ValueKind = JsonValueKind.Number AndAlso el.TryGetInt64(li) Then
      Return (li <> 0)
    End If

    ' string: "true"/"false"/"1"/"0"
    If el.ValueKind = JsonValueKind.String Then
      Dim s = el.GetString()
      If String.IsNullOrWhiteSpace(s) Then Return Nothing

      Dim v As Boolean
      If Boolean.TryParse(s, v) Then Return v

      If s = "1" Then Return True
      If s = "0" Then Return False
    End If

    Return Nothing
  End Function

  ' ROUTINE UTILITAIRES POUR LES LOGS

  Private Sub LogInfo(message As String)
    ' The timestamp is local time with hours, minutes and seconds only, and no date.
    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] {message}")
  End Sub

  Private Sub LogWarn(message As String)
    ' The colour is reset after each line so later output returns to the default.
    Console.ForegroundColor = ConsoleColor.Yellow
    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] WARNING: {message}")
    Console.ResetColor()
  End Sub

  Private Sub LogError(message As String)
    Console.ForegroundColor = ConsoleColor.Red
    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] ERROR: {message}")
    Console.ResetColor()
  End Sub

  ' UTILITAIRE POUR RENEWAL TOKEN

  Private Function EnsureValidToken(config As IConfiguration, tokenRepo As TokenRepository, token As StoredToken) As StoredToken

    ' A refresh happens when the expiry is unknown or falls within 5 minutes. For example, a token
    ' expiring at 10:03 and checked at 10:00 is refreshed. Every failure path logs a warning and
    ' returns the original token, so the caller carries on with it.
    Dim skew = TimeSpan.FromMinutes(5)
    If Not token.ExpiresAtUtc.HasValue OrElse token.ExpiresAtUtc.Value <= DateTime.UtcNow.Add(skew) Then

      If String.IsNullOrWhiteSpace(token.RefreshToken) Then
        LogWarn("Refresh token manquant, impossible de renouveler l'accès.")
        Return token
      End If

      Dim clientId = config("Sellsy:ClientId")
      Dim clientSecret = config("Sellsy:ClientSecret")

      If String.IsNullOrWhiteSpace(clientId) OrElse String.IsNullOrWhiteSpace(clientSecret) Then
        LogWarn("Sellsy:ClientId ou Sellsy:ClientSecret manquant pour le refresh.")
        Return token
      End If

      Dim oauth As New SellsyOAuthClient()

      Try
        Dim refreshed = oauth.RefreshTokenAsync(clientId, clientSecret, token.RefreshToken) _
                          .GetAwaiter() _
                          .GetResult()

        ' The new token pair is saved before it is returned, so the next run starts from it even
        ' though this run only uses the returned copy.
        tokenRepo.UpsertToken(refreshed.accessToken, refreshed.refreshToken, refreshed.expiresAtUtc)
        LogInfo("Token Sellsy rafraîchi automatiquement.")

        Return New StoredToken With {
                    .AccessToken = refreshed.accessToken,
                    .RefreshToken = refreshed.refreshToken,
                    .ExpiresAtUtc = refreshed.expiresAtUtc
                }
      Catch ex As Exception
        LogWarn($"Erreur de refresh token : {ex.Message}")
        Return token
      End Try
    End If

    Return token
  End Function

End Module
