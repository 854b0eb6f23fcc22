Imports System.IO
Imports System.Text

''' <summary>
''' The site, started as the README does (stubs/start) on its own port and data folder, with the
''' sample data loaded. The tests share it and run one after another.
''' </summary>
Public NotInheritable Class Site
    Implements IDisposable

    ''' <summary>
    ''' The folder that holds Elixir.slnx, found once for the run; stubs/start and stubs/load-sample
    ''' are taken from under it.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()

    ''' <summary>The sample instance's CRM environment, encoded.</summary>
    Friend Shared ReadOnly Crm As String = Encode("CRM", "web01.acme.example", "sql01.acme.example")

    Private ReadOnly _Process As Process
    ''' <summary>
    ''' A fresh folder for each Site, handed to the site and to every Run child through ELIXIR_DATA,
    ''' and deleted by Dispose.
    ''' </summary>
    Friend ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "elixir-tests-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly Http As HttpClient

    Public Sub New()
        Dim port As Integer = FreePort()
        ' Because the base ends in /v1/, relative actions such as Inquire resolve under it, while
        ' the "/" probe below goes to the server root.
        Http = New HttpClient With {.BaseAddress = New Uri($"http://127.0.0.1:{port}/v1/")}
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs", "start"))
        start.Environment("ELIXIR_PORT") = port.ToString()
        start.Environment("ELIXIR_DATA") = Data
        _Process = Process.Start(start)
        ' A fixture that fails to start is not disposed by xunit: the site is stopped here.
        Try
            ' nginx answers 502 until Mono listens; the first answer of the site has started it.
            Dim deadline As Date = Date.Now.AddMinutes(3)
            Do
                Try
                    ' A refused connection surfaces from Result as an AggregateException and is
                    ' ignored, so the probe is retried every half second for up to three minutes.
                    If Http.GetAsync("/").Result.StatusCode <> HttpStatusCode.BadGateway Then Exit Do
                Catch ex As AggregateException
                End Try
                If Date.Now > deadline Then Throw New TimeoutException("The site did not start.")
                Threading.Thread.Sleep(500)
            Loop
            ' The sample is loaded only once the site answers, into the same data folder through
            ' Run's ELIXIR_DATA.
            Run(Path.Combine(Root, "stubs", "load-sample"))
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Takes the sample data back to how it was loaded.</summary>
    Friend Sub Reset()
        ' Entities up to 105 are the loaded sample, and tests add theirs from 106 upward; the
        ' instance's count, maximum and LicensesUpdated go back to what the tests expect at the
        ' start.
        Sql("DELETE FROM dbo.Entity WHERE EntityID > 105; DELETE FROM ext.Environment; DELETE FROM ext.Server;
DELETE FROM ext.Statistics; DELETE FROM ext.LoginStatistics; DELETE FROM ext.PluginStatistics;
UPDATE ext.ProductInstance SET EnvironmentCount = 0, EnvironmentMax = 3, LicensesUpdated = '2026-12-01 09:00:00';")
    End Sub

    ''' <summary>Runs SQL on the site's data as an administrator would; the rows it selects, a line each.</summary>
    Friend Function Sql(statement As String) As String
        ' sqlite3 opens an in-memory database and attaches the two data files as dbo and ext, so
        ' statements use those prefixes; -bail stops at the first error, which makes Run throw,
        ' and the rows come back with columns joined by "|".
        Return Run("sqlite3", "-bail", "-cmd", $"ATTACH '{Data}/dbo.db' AS dbo", "-cmd", $"ATTACH '{Data}/ext.db' AS ext", ":memory:", statement).Trim()
    End Function

    Friend Function [Get](action As String, data As String) As HttpResponseMessage
        ' The data is escaped because base64 contains +, / and =, which would be misread in a
        ' query string.
        Return Http.GetAsync(action & "?data=" & Uri.EscapeDataString(data)).Result
    End Function

    Friend Function Post(action As String, data As String) As HttpResponseMessage
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("data", data)})
        Return Http.PostAsync(action, form).Result
    End Function

    ''' <summary>An encoded ElixirData for the sample instance unless another is named.</summary>
    Friend Shared Function Encode(database As String, webHost As String, dbHost As String,
                                  Optional instance As String = "acme-prod-1",
                                  Optional statistics As XElement = Nothing) As String
        ' When statistics is Nothing, the embedded expression adds no child; the XML is then sent
        ' as UTF-8 base64, which Decode reverses.
        Dim x As XElement = <ElixirData>
                                <ClientID>ACME-001</ClientID>
                                <InstanceID><%= instance %></InstanceID>
                                <ApplicationName>Acme CRM</ApplicationName>
                                <DatabaseHost><%= dbHost %></DatabaseHost>
                                <DatabaseName><%= database %></DatabaseName>
                                <ServerHost><%= webHost %></ServerHost>
                                <%= statistics %>
                            </ElixirData>
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(x.ToString()))
    End Function

    Friend Shared Function Decode(encoded As String) As XElement
        Return XElement.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(encoded)))
    End Function

    ''' <summary>The decoded ElixirResult of an answer that must be 200.</summary>
    Friend Shared Function Result(response As HttpResponseMessage) As XElement
        ' A wrong status fails here, before any attempt to decode an error body.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return Decode(response.Content.ReadAsStringAsync().Result)
    End Function

    Friend Shared Function ErrorCode(response As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode)
        ' The site reports failures as a 400 with exactly one error-code header.
        Return response.Headers.GetValues("error-code").Single()
    End Function

    Private Function Run(file As String, ParamArray args() As String) As String
        Dim info As New ProcessStartInfo(file) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        info.Environment("ELIXIR_DATA") = Data
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        ' A nonzero exit throws with the child's stderr, so a failing SQL statement or loader
        ' fails the calling test.
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException($"{file} failed: {errors}")
            Return output
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port, and the listener is stopped so that the site
        ' can bind it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Function FindRoot() As String
        Dim folder As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "Elixir.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) also stops the processes that the start script launched, so none of them keep
        ' the port or the data folder in use before the folder is deleted.
        _Process.Kill(True)
        _Process.WaitForExit()
        Directory.Delete(Data, True)
    End Sub

End Class

''' <summary>
''' Ties the "site" collection name to the Site fixture, which xunit creates once, passes to each
''' class's constructor, and disposes after the last test.
''' </summary>
<CollectionDefinition("site")>
Public NotInheritable Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
