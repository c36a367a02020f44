' Calls the repositories directly against a Harness database and reads back what they stored,
' covering length cuts, blank-to-NULL storage and MarkRunEnded not throwing.
Imports Xunit

''' <summary>The repository limits that every run relies on, against the SQL Server stand-in.</summary>
Public Class RepositoryTests

    <Fact>
    Public Sub ApiLog_CutsUrlAndSnippetAndStoresBlanksAsNull()
        Dim h As New Harness()
        Dim runId = Guid.NewGuid()
        Dim repo As New ApiLogRepository(h.ConnectionString)
        ' The URL is 8 + 742 = 750 characters and the snippet 5000; the seventh argument is
        ' RequestHash, the eighth the snippet, the ninth the error.
        repo.InsertApiLog(runId, "Invoice", "42", "GET", "https://" & New String("u"c, 742), 200, Nothing, New String("s"c, 5000), "boom")
        ' Whitespace, tab and empty strings and a Nothing status are all expected to be stored as
        ' NULL.
        repo.InsertApiLog(runId, " ", "", "POST", "https://short", Nothing, " ", vbTab, "")

        Dim rows = h.Rows("SELECT Url, ResponseSnippet, EntityType, SellsyId, HttpStatus, RequestHash, Error FROM dbo.SellsyApiLog WHERE RunId = @p0 ORDER BY Id", runId)
        ' The URL is cut to 500 characters (8 + 492) and the snippet to 2000.
        Assert.Equal(New Object() {"https://" & New String("u"c, 492), New String("s"c, 2000), "Invoice", "42", 200, DBNull.Value, "boom"}, rows(0))
        Assert.Equal(New Object() {"https://short", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}, rows(1))
    End Sub

    <Fact>
    Public Sub MarkRunEnded_CutsTheMessageTo2000AndNeverThrows()
        Dim h As New Harness()
        Dim runId = Guid.NewGuid()
        Dim repo As New RunRepository(h.ConnectionString)
        repo.InsertRunStarted(runId, "machine", "user")
        ' A 2500-character message is expected back cut to 2000, with EndedAtUtc set.
        repo.MarkRunEnded(runId, "ERROR", New String("e"c, 2500))
        Dim row = Assert.Single(h.Rows("SELECT Status, Message, EndedAtUtc FROM dbo.SellsySyncRun WHERE RunId = @p0", runId))
        Assert.Equal(New Object() {"ERROR", New String("e"c, 2000)}, {row(0), row(1)})
        Assert.IsType(Of DateTime)(row(2))

        ' Port 1 with a one-second connect timeout cannot be reached, so the update fails, and
        ' MarkRunEnded must not let that failure escape.
        Dim unreachable As New RunRepository("Server=127.0.0.1,1;User Id=x;Password=y;Encrypt=False;Connect Timeout=1")
        Assert.Null(Record.Exception(Sub() unreachable.MarkRunEnded(runId, "ERROR", "x")))
    End Sub
End Class
