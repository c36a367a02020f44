' Runs the worker's run command once per scenario and checks the single run row and the API log it
' leaves. The scenarios cover a lock already held, a missing token, a token the API refuses, a
' token close to expiry, and what a second run fetches again.
Imports Xunit

''' <summary>The rules a scheduled run rests on, each through the built program.</summary>
Public Class RunRuleTests

    ''' <summary>
    ''' Asserts that exactly one run row exists and returns its status and message.
    ''' </summary>
    Private Shared Function RunRow(h As Harness) As Object()
        Return Assert.Single(h.Rows("SELECT Status, Message FROM dbo.SellsySyncRun"))
    End Function

    <Fact>
    Public Sub Run_IsSkippedWhileAnotherConnectionHoldsTheGlobalLock()
        Dim h As New Harness()
        h.SignIn()
        ' Pooling=False gives the lock its own physical connection, so disposing it ends the
        ' session holding the lock. A timeout of 0 returns at once, and a non-null result means
        ' the lock was taken.
        Using held = New SqlAppLock(h.ConnectionString & ";Pooling=False").TryAcquire("SELLSY_SYNC_GLOBAL_LOCK", 0)
            Assert.NotNull(held)
            ' RunOnce returns once the SKIPPED row appears, while the lock is still held.
            h.RunOnce()
        End Using
        Assert.Equal(New Object() {"SKIPPED", "Lock global déjà détenu."}, RunRow(h))
        ' A skipped run must make no API call at all.
        Assert.Empty(h.Rows("SELECT 1 FROM dbo.SellsyApiLog"))
    End Sub

    <Fact>
    Public Sub Run_EndsInErrorWithoutAStoredToken()
        Dim h As New Harness()
        ' No SignIn, so the token table is empty.
        h.RunOnce()
        Assert.Equal(New Object() {"ERROR", "Aucun token Sellsy en base."}, RunRow(h))
    End Sub

    <Fact>
    Public Sub Run_EndsInErrorWithTheExceptionWhenTheApiRefusesTheToken()
        Dim h As New Harness()
        ' A token the API never issued, valid for an hour, so no refresh is tried and it is sent
        ' as it stands.
        Call New TokenRepository(h.ConnectionString).UpsertToken("not-issued", Nothing, DateTime.UtcNow.AddHours(1))
        h.RunOnce()
        Dim row = RunRow(h)
        Assert.Equal("ERROR", CStr(row(0)))
        Assert.Contains("Sellsy companies failed HTTP 401", CStr(row(1)))
        ' Exactly one logged call with 401 shows the run stops at its first companies request.
        Assert.Equal(401, CInt(Assert.Single(h.Rows("SELECT HttpStatus FROM dbo.SellsyApiLog"))(0)))
    End Sub

    <Fact>
    Public Sub Run_RefreshesATokenThatExpiresWithinFiveMinutesAndStoresTheNewPair()
        ' A 120-second lifetime falls within the five-minute window, so the run must refresh
        ' before calling the API.
        Dim h As New Harness(expiresIn:=120)
        h.SignIn()
        Dim before = Assert.Single(h.Rows("SELECT AccessToken, RefreshToken FROM dbo.SellsyOAuthToken"))
        Dim output = h.RunOnce()
        Assert.Contains("Token Sellsy rafraîchi automatiquement.", output)
        Assert.Contains("Run terminé avec succès", output)
        Dim after = Assert.Single(h.Rows("SELECT AccessToken, RefreshToken, ExpiresAtUtc FROM dbo.SellsyOAuthToken"))
        Assert.NotEqual(before(0), after(0))
        Assert.NotEqual(before(1), after(1))
        ' The refreshed pair again gets 120 seconds; the lower bound of 60 leaves time for the run
        ' itself.
        Assert.InRange((CDate(after(2)) - DateTime.UtcNow).TotalSeconds, 60, 120)
    End Sub

    <Fact>
    Public Sub SecondRun_FetchesDetailsOnlyForInvoicesStoredWithoutDepositFlag()
        Dim h As New Harness()
        h.SignIn()
        h.RunOnce()
        h.RunOnce()
        ' The latest run by StartedAtUtc is the second one.
        Dim secondRun = h.Scalar("SELECT TOP 1 RunId FROM dbo.SellsySyncRun ORDER BY StartedAtUtc DESC")
        Dim fetched = h.Rows("SELECT SellsyId FROM dbo.SellsyApiLog WHERE RunId = @p0 AND EntityType = N'Invoice'", secondRun)
        ' Only 5004 is fetched again: every other invoice already got a deposit flag stored by the
        ' first run.
        Assert.Equal({"5004"}, fetched.Select(Function(r) CStr(r(0))))
    End Sub
End Class
