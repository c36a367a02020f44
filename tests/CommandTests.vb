' Drives each command of the built worker through Harness, which runs it as a separate process
' against local API and SQL servers, then checks both the printed output and the rows left in the
' database. auth-url is checked against its stored PKCE row, auth-exchange for the tokens it
' stores and for its error paths, and run for the staging tables and the API log it fills. Tests
' needing a token call Harness.SignIn first, which itself runs auth-url and then auth-exchange.
' Each test builds its own Harness, so no state passes between tests.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Xunit

''' <summary>One test a command, each through the built program as a user runs it.</summary>
Public Class CommandTests

    <Fact>
    Public Sub AuthUrl_PrintsUrlWhoseChallengeAndStateMatchTheStoredPkceRow()
        Dim h As New Harness()
        ' Only the last non-blank output line is taken as the URL, so any log lines printed before
        ' it do not matter.
        Dim url = New Uri(h.Run({"auth-url"}).Trim().Split(ControlChars.Lf).Last().Trim())
        Dim query = HttpUtility.ParseQueryString(url.Query)
        ' Assert.Single also checks that auth-url left exactly one PKCE row for the provider.
        Dim stored = Assert.Single(h.Rows("SELECT CodeVerifier, State FROM dbo.SellsyOAuthPkce WHERE Provider = N'SELLSY'"))

        Assert.Equal("https://login.sellsy.com/oauth2/authorization", url.GetLeftPart(UriPartial.Path))
        Assert.Equal("test-client", query("client_id"))
        Assert.Equal("http://localhost/callback", query("redirect_uri"))
        Assert.Equal("S256", query("code_challenge_method"))
        ' Recomputes the S256 challenge from the stored verifier: SHA-256 of its ASCII bytes,
        ' Base64 with padding stripped and + and / swapped for - and _. A match proves the stored
        ' verifier belongs to the URL that was printed.
        Dim challenge = Convert.ToBase64String(SHA256.HashData(Encoding.ASCII.GetBytes(CStr(stored(0))))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Assert.Equal(challenge, query("code_challenge"))
        Assert.Equal(CStr(stored(1)), query("state"))
    End Sub

    <Fact>
    Public Sub AuthExchange_StoresTheIssuedTokensWithTheirExpiry()
        Dim h As New Harness()
        ' SignIn runs auth-url, follows the server's redirect to get a code, and runs
        ' auth-exchange with that code.
        h.SignIn()
        Dim token = Assert.Single(h.Rows("SELECT AccessToken, RefreshToken, ExpiresAtUtc FROM dbo.SellsyOAuthToken WHERE Provider = N'SELLSY'"))
        Assert.Matches("^[0-9a-f]{48}$", CStr(token(0)))
        Assert.Matches("^[0-9a-f]{48}$", CStr(token(1)))
        ' With the default expiresIn of 3600, the expiry must land 3500 to 3600 seconds ahead; the
        ' lower bound leaves 100 seconds for the process to run.
        Assert.InRange((CDate(token(2)) - DateTime.UtcNow).TotalSeconds, 3500, 3600)
    End Sub

    <Fact>
    Public Sub AuthExchange_ReportsItsCheckedMistakesAndStoresNothing()
        Dim h As New Harness()
        ' No --code argument at all gives the usage line.
        Assert.Contains("Usage: SellsyWorker.exe auth-exchange --code=XXXX", h.Run({"auth-exchange"}))
        ' A code is given, but auth-url has not run in this folder yet, so there is no verifier to
        ' send.
        Assert.Contains("PKCE verifier introuvable", h.Run({"auth-exchange", "--code=abc"}))

        ' Once auth-url has stored a verifier, a wrong code reaches the token endpoint, which
        ' answers 400 with invalid_grant.
        h.Run({"auth-url"})
        Dim output = h.Run({"auth-exchange", "--code=wrong"})
        Assert.Contains("Erreur auth-exchange :", output)
        Assert.Contains("Token endpoint error 400", output)
        Assert.Contains("invalid_grant", output)
        ' A failed exchange must leave the token table empty.
        Assert.Empty(h.Rows("SELECT 1 FROM dbo.SellsyOAuthToken"))
    End Sub

    <Fact>
    Public Sub Run_FillsTheStagingTablesAndLogsEveryCall_ThenStopsOnCtrlC()
        ' 105 companies; the log checked below holds two Company calls for them.
        Dim h As New Harness(companies:=105)
        h.SignIn()
        Assert.Contains("Run terminé avec succès", h.RunOnce())

        Dim run = Assert.Single(h.Rows("SELECT RunId, Status, Message FROM dbo.SellsySyncRun"))
        Assert.Equal(New Object() {"SUCCESS", "Run terminé avec succès"}, {run(1), run(2)})
        Dim runId = run(0)
        Assert.Equal(105, CInt(h.Scalar("SELECT COUNT(*) FROM dbo.SellsyCompany_Staging")))
        Dim company = Assert.Single(h.Rows("SELECT Name, CompanyType, IsArchived, CreatedAtSellsyUtc FROM dbo.SellsyCompany_Staging WHERE SellsyCompanyId = N'1105'"))
        ' Company i gets id 1000 + i from Harness, so Company 105 is id 1105.
        Assert.Equal({"Company 105", "client", False, New DateTime(2024, 1, 1)}, company)

        Dim invoices = h.Rows("SELECT SellsyInvoiceId, TotalExclTax, TotalInclTax, IsDeposit, CompanyId, InvoiceDate, DueDate, CreatedAtSellsyUtc, PublicLink, PdfLink FROM dbo.SellsyInvoice_Staging ORDER BY SellsyInvoiceId")
        Assert.Equal(4, invoices.Count)
        Assert.Equal(New Object() {"5001", 1000D, 1200D, False, "1001", New DateTime(2025, 1, 15), New DateTime(2025, 2, 14), New DateTime(2025, 1, 15, 9, 0, 0), "https://pub/5001", "https://pdf/5001"}, invoices(0))
        Assert.Equal(New Object() {True, "1002"}, {invoices(1)(3), invoices(1)(4)})
        ' The third invoice has fractional totals and no company, stored as DBNull.
        Assert.Equal(New Object() {80.5D, 96.6D, True, DBNull.Value}, {invoices(2)(1), invoices(2)(2), invoices(2)(3), invoices(2)(4)})
        ' A NULL IsDeposit is the state that, per
        ' SecondRun_FetchesDetailsOnlyForInvoicesStoredWithoutDepositFlag, makes a later run fetch
        ' that invoice's details again.
        Assert.Equal(DBNull.Value, invoices(3)(3))

        Dim creditNotes = h.Rows("SELECT SellsyCreditNoteId, TotalExclTax, TotalInclTax, CompanyId, CreditNoteDate FROM dbo.SellsyCreditNote_Staging ORDER BY SellsyCreditNoteId")
        Assert.Equal(2, creditNotes.Count)
        Assert.Equal(New Object() {"7001", 100D, 120D, "1001", New DateTime(2025, 2, 20)}, creditNotes(0))

        Dim calls = h.Rows("SELECT EntityType, HttpMethod, HttpStatus, RunId FROM dbo.SellsyApiLog ORDER BY Id")
        ' Expected order: the company pages, one invoice search, then one detail call per staged
        ' invoice (four), then one credit note search and one detail call per staged credit note
        ' (two).
        Assert.Equal("Company Company InvoiceSearch Invoice Invoice Invoice Invoice CreditNoteSearch CreditNote CreditNote", String.Join(" ", calls.Select(Function(c) c(0))))
        ' Every logged call must carry HTTP 200 and the id of the single run.
        Assert.All(calls, Sub(c) Assert.Equal(New Object() {200, runId}, {c(2), c(3)}))
    End Sub

    <Fact>
    Public Sub UnknownCommand_PrintsTheCommandList_AndAMissingConnectionStringStopsEveryCommand()
        ' "help" is not one of the commands, so it falls through to the command list.
        Assert.Contains("Commandes disponibles :", New Harness().Run({"help"}))

        ' Without ConnectionStrings in appsettings.json, even auth-url must stop before printing
        ' any URL.
        Dim output = New Harness(withConnectionString:=False).Run({"auth-url"})
        Assert.Contains("Connection string SellsyDb manquante dans appsettings.json", output)
        Assert.DoesNotContain("https://login.sellsy.com", output)
    End Sub
End Class
