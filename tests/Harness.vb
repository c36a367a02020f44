' Builds one isolated environment per test and runs the worker inside it. The constructor writes
' data.json from TestData.json plus generated companies, starts a SQL server over a SQLite file
' and an API server that reads data.json and is reached as an HTTPS proxy, then writes
' appsettings.json into a fresh temp folder. Run starts the worker with that folder as its working
' directory and the proxy in its environment; RunOnce and SignIn build on Run. Rows and Scalar
' query the database through the same connection string the worker is given.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json.Nodes
Imports Microsoft.Data.SqlClient
Imports SellsyStandIns
Imports Xunit

''' <summary>
''' One test's world: both stand-ins on free ports with a fresh SQLite file and a data file written
''' here, and a working folder whose appsettings.json points SellsyWorker at them.
''' </summary>
Public Class Harness
    ''' <summary>
    ''' A unique temp folder per Harness, so the data file, database and settings of different tests
    ''' never meet.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("sellsy-test-").FullName
    Public ReadOnly ConnectionString As String
    Private ReadOnly _proxy As String
    Private ReadOnly _certificate As String

    ''' <summary>
    ''' expiresIn replaces the token lifetime in the data file; companies adds that many generated
    ''' companies; withConnectionString False leaves ConnectionStrings out of the settings.
    ''' </summary>
    Public Sub New(Optional expiresIn As Integer = 3600, Optional companies As Integer = 3, Optional withConnectionString As Boolean = True)
        Dim data = JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "TestData.json")))
        data("expires_in") = expiresIn
        For i = 1 To companies
            ' Ids are 1000 + i and names "Company i"; for example, companies:=105 yields ids 1001
            ' to 1105.
            data("companies").AsArray().Add(New JsonObject From {{"id", 1000 + i}, {"type", "client"}, {"name", $"Company {i}"}, {"is_archived", False}, {"created", "2024-01-01T00:00:00Z"}})
        Next
        File.WriteAllText(Path.Combine(Folder, "data.json"), data.ToJsonString())

        ' Start(0) lets the server pick a free port and returns it; Schema.sql comes from the test
        ' output folder.
        Dim sqlPort = New SqlServerStandIn(Path.Combine(Folder, "db.sqlite"), Path.Combine(AppContext.BaseDirectory, "Schema.sql")).Start(0)
        _certificate = Path.Combine(Folder, "ca.pem")
        ' The certificate path is passed to the API server here and later handed to the worker as
        ' SSL_CERT_FILE.
        _proxy = $"http://127.0.0.1:{New CrmApiStandIn(Path.Combine(Folder, "data.json"), _certificate).Start(0)}"
        ConnectionString = $"Server=127.0.0.1,{sqlPort};Database=SellsyDb;User Id=test;Password=test;Encrypt=False"

        Dim settings As New JsonObject From {
            {"Worker", New JsonObject From {{"IntervalMinutes", 15}}},
            {"Sellsy", New JsonObject From {{"ClientId", "test-client"}, {"ClientSecret", "test-secret"}, {"RedirectUri", "http://localhost/callback"},
                                            {"Scopes", ""}, {"CompaniesGetUrl", "https://api.sellsy.com/v2/companies"}}}}
        ' Only the connection string is optional; every other setting is always written.
        If withConnectionString Then settings("ConnectionStrings") = New JsonObject From {{"SellsyDb", ConnectionString}}
        File.WriteAllText(Path.Combine(Folder, "appsettings.json"), settings.ToJsonString())
    End Sub

    ''' <summary>
    ''' Runs SellsyWorker in its own process from the working folder. With stopWhen, it sends SIGINT
    ''' once the condition holds and expects the process to end by itself.
    ''' </summary>
    Public Function Run(args As String(), Optional stopWhen As Func(Of String, Boolean) = Nothing) As String
        ' Launched through dotnet with the worker DLL from the test output folder; both output
        ' streams are redirected so they can be captured.
        Dim start As New ProcessStartInfo("dotnet") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "SellsyWorker.dll"))
        For Each a In args
            start.ArgumentList.Add(a)
        Next
        ' The worker's HTTPS calls are routed to the local API server through this proxy variable.
        start.Environment("HTTPS_PROXY") = _proxy
        start.Environment("SSL_CERT_FILE") = _certificate
        Dim output As New StringBuilder()
        Using p = Process.Start(start)
            ' Output and error events arrive on separate threads, so both append under a lock into
            ' one buffer.
            AddHandler p.OutputDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
            AddHandler p.ErrorDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            ' With stopWhen, the buffer is polled every 200 ms for up to 90 seconds; the loop also
            ' ends if the process exits on its own.
            If stopWhen IsNot Nothing Then
                Dim deadline = DateTime.UtcNow.AddSeconds(90)
                While Not stopWhen(Snapshot(output)) AndAlso Not p.HasExited
                    If DateTime.UtcNow > deadline Then p.Kill() : Throw New TimeoutException(Snapshot(output))
                    Threading.Thread.Sleep(200)
                End While
                ' Sends SIGINT through the system kill command, so this path needs a platform that
                ' provides kill.
                Process.Start("kill", $"-INT {p.Id}").WaitForExit()
            End If
            ' After up to 60 s of waiting, a process that is still running is killed and the test
            ' fails with the output collected so far.
            If Not p.WaitForExit(60000) Then p.Kill() : Throw New TimeoutException("did not end: " & Snapshot(output))
            ' The overload without a timeout also waits until the redirected output events have
            ' drained, so the returned text is complete.
            p.WaitForExit()
        End Using
        Return Snapshot(output)
    End Function

    Private Shared Sub SyncLockAppend(output As StringBuilder, line As String)
        ' A null line marks the end of a stream and is not recorded.
        If line Is Nothing Then Return
        SyncLock output
            output.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads under the same lock as the appends, giving a consistent copy while output is still
    ''' arriving.
    ''' </summary>
    Private Shared Function Snapshot(output As StringBuilder) As String
        SyncLock output
            Return output.ToString()
        End SyncLock
    End Function

    ''' <summary>Runs the run command until its first run has left its row ended, then stops it with SIGINT.</summary>
    Public Function RunOnce() As String
        ' Success is detected from the output text, while failure and skip are detected from the
        ' run table, which is queried on every poll.
        Return Run({"run"}, Function(o) o.Contains("Run terminé avec succès") OrElse
                                  Rows("SELECT 1 FROM dbo.SellsySyncRun WHERE Status IN (N'ERROR', N'SKIPPED')").Count > 0)
    End Function

    ''' <summary>auth-url, the stand-in's 302 for the printed URL, then auth-exchange with its code.</summary>
    Public Function SignIn() As String
        ' The last output line of auth-url is taken as the authorization URL.
        Dim url = Run({"auth-url"}).Trim().Split(ControlChars.Lf).Last().Trim()
        ' Redirects are turned off so the 302 Location header can be read, and any server
        ' certificate is accepted for this request.
        Dim handler As New HttpClientHandler With {.Proxy = New WebProxy(_proxy), .AllowAutoRedirect = False,
            .ServerCertificateCustomValidationCallback = Function(m, c, ch, errors) True}
        Using http As New HttpClient(handler)
            Dim location = http.GetAsync(url).Result.Headers.Location.ToString()
            ' The authorization code is read from the query string of the redirect target.
            Dim code = Web.HttpUtility.ParseQueryString(New Uri(location).Query)("code")
            Assert.Contains("Token Sellsy enregistré en base.", Run({"auth-exchange", "--code=" & code}))
            Return code
        End Using
    End Function

    Public Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim result As New List(Of Object())
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        result.Add(row)
                    End While
                End Using
                Return result
            End Using
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        Dim found = Rows(sql, values)
        ' Nothing when the query returns no rows, otherwise the first column of the first row.
        Return If(found.Count = 0, Nothing, found(0)(0))
    End Function
End Class
