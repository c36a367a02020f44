' Checks the functions that build what the program sends, with no servers or processes involved.
' Each assertion compares an exact string, so parameter order, separators and percent-escaping are
' all fixed by these tests.
Imports Xunit

''' <summary>The public pure functions that build what the program sends.</summary>
Public Class PureFunctionTests

    <Fact>
    Public Sub Pkce_GivesRfc7636sPublishedChallengeAndA43CharacterVerifier()
        ' A fixed verifier/challenge pair pins the exact S256 encoding; a fresh verifier must be
        ' 43 URL-safe characters.
        Assert.Equal("E9Melhoa2OwvFrEMTJguCHaoeK1t8URWbuGJSstw-cM", Pkce.ComputeCodeChallengeS256("dBjftJeZ4CVP-mB92K27uhbUJU1p1r_wW1gFWFOEjXk"))
        Assert.Matches("^[A-Za-z0-9_-]{43}$", Pkce.GenerateCodeVerifier())
    End Sub

    <Fact>
    Public Sub BuildAuthorizeUrl_EscapesValuesAndLeavesOutBlankScopeAndState()
        Dim oauth As New SellsyOAuthClient()
        ' Arguments are client id, redirect URI, scope, state and challenge; & becomes %26, +
        ' becomes %2B, and a space becomes %20, not +. Scope and state come after
        ' code_challenge_method.
        Assert.Equal("https://login.sellsy.com/oauth2/authorization?response_type=code&client_id=a%26b&redirect_uri=http%3A%2F%2Fh%2Fcb%3Fx%3D1&code_challenge=c%2B&code_challenge_method=S256&scope=s%20t&state=st",
                     oauth.BuildAuthorizeUrl("a&b", "http://h/cb?x=1", "s t", "st", "c+"))
        ' A whitespace-only scope and an empty state are left out entirely.
        Assert.Equal("https://login.sellsy.com/oauth2/authorization?response_type=code&client_id=a&redirect_uri=r&code_challenge=c&code_challenge_method=S256",
                     oauth.BuildAuthorizeUrl("a", "r", " ", "", "c"))
    End Sub

    <Fact>
    Public Sub BuildCompaniesUrl_JoinsWithQuestionMarkOrAmpersandAndEscapesOrLeavesOutTheOffset()
        ' A base without a query gets "?"; one with a query gets "&"; a null offset is left out.
        Assert.Equal("https://h/v2/companies?limit=100", SellsyUrlBuilder.BuildCompaniesUrl("https://h/v2/companies", 100, Nothing))
        Assert.Equal("https://h/c?x=1&limit=5&offset=a%20b", SellsyUrlBuilder.BuildCompaniesUrl("https://h/c?x=1", 5, "a b"))
        ' A trailing "?" or "&" is reused rather than doubled, and a blank or whitespace offset is
        ' left out.
        Assert.Equal("https://h/c?limit=5", SellsyUrlBuilder.BuildCompaniesUrl("https://h/c?", 5, " "))
        Assert.Equal("https://h/c?x=1&limit=5", SellsyUrlBuilder.BuildCompaniesUrl("https://h/c?x=1&", 5, ""))
    End Sub

    <Fact>
    Public Sub BuildSearchUrl_OrdersByCreationAndEscapesTheCursor()
        ' order_by=created and order_direction=asc are always added; in the cursor, + becomes %2B
        ' and = becomes %3D.
        Assert.Equal("https://api.sellsy.com/v2/invoices/search?limit=100&order_by=created&order_direction=asc&offset=a%2Bb%3D",
                     SellsyDocumentUrlBuilder.BuildSearchUrl(SellsyDocumentUrlBuilder.InvoicesSearchUrl(), 100, "a+b="))
        Assert.Equal("https://api.sellsy.com/v2/credit-notes/search?limit=100&order_by=created&order_direction=asc",
                     SellsyDocumentUrlBuilder.BuildSearchUrl(SellsyDocumentUrlBuilder.CreditNotesSearchUrl(), 100, Nothing))
    End Sub
End Class
