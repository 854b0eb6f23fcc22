''' <summary>
''' Reserve, Release, Confirm and Inquire on the sample instance (at most 3 environments).
''' </summary>
<Collection("site")>
Public NotInheritable Class EnvironmentTests

    ''' <summary>
    ''' A second environment of the sample instance, on the same hosts as Site.Crm but with database
    ''' HR, for tests that need two distinct environments.
    ''' </summary>
    Private Shared ReadOnly Hr As String = Site.Encode("HR", "web01.acme.example", "sql01.acme.example")

    Private ReadOnly _Site As Site

    Public Sub New(site As Site)
        _Site = site
        ' xunit builds a new instance for each test, so this reset runs before every test: count
        ' 0, maximum 3, no environments or servers.
        site.Reset()
    End Sub

    Private Function Count() As String
        ' Entity 103 is the instance that Reserve parents new environments under, as the first
        ' test checks; the value comes back as sqlite3's text.
        Return _Site.Sql("SELECT EnvironmentCount FROM ext.ProductInstance WHERE EntityID = 103")
    End Function

    Private Function Inquire(data As String) As String
        ' Result asserts status 200 first; the Content element holds "True" or "False" in these
        ' tests.
        Return Site.Result(_Site.Get("Inquire", data)).<Content>.Value
    End Function

    ''' <summary>
    ''' Every successful answer must also carry the wildcard CORS header.
    ''' </summary>
    Private Shared Sub AssertOK(response As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("*", response.Headers.GetValues("Access-Control-Allow-Origin").Single())
    End Sub

    <Fact>
    Public Sub ReserveCreatesEnvironmentAndItsServers()
        AssertOK(_Site.Get("Reserve", Site.Crm))
        ' The environment takes its name from ApplicationName, sits under instance 103, starts
        ' unreleased, and its host names are stored upper-cased.
        Assert.Equal("Acme CRM|103|CRM|0|WEB01.ACME.EXAMPLE|SQL01.ACME.EXAMPLE", _Site.Sql(
            "SELECT e.Name, e.ParentID, x.DatabaseName, x.Released, w.FQDN, d.FQDN FROM ext.Environment AS x
             JOIN dbo.Entity AS e ON e.EntityID = x.EntityID
             JOIN ext.Server AS w ON w.EntityID = x.WebServer JOIN ext.Server AS d ON d.EntityID = x.DatabaseServer"))
        ' Each host becomes a server under entity 101, with its role taken from a selection list
        ' item: the database host gets data.server and the web host gets web.server.
        Assert.Equal("SQL01|101|ACME.EXAMPLE|data.server" & vbLf & "WEB01|101|ACME.EXAMPLE|web.server", _Site.Sql(
            "SELECT e.Name, e.ParentID, s.Domain, i.CustomID FROM ext.Server AS s JOIN dbo.Entity AS e ON e.EntityID = s.EntityID
             JOIN dbo.SelectionListItem AS i ON i.SelectionListItemID = s.Role ORDER BY e.Name"))
        Assert.Equal("1", Count())
    End Sub

    <Fact>
    Public Sub ServersAreFoundByFqdnIgnoringCaseAndSplitAtFirstDot()
        ' The same host appears in two letter cases, and again in upper case below, yet only one
        ' server row results; "APP01.EU.ACME.EXAMPLE" splits into name APP01 and domain
        ' EU.ACME.EXAMPLE, while db02 has no dot and so gets an empty domain.
        AssertOK(_Site.Get("Reserve", Site.Encode("CRM", "app01.eu.acme.example", "APP01.eu.acme.example")))
        AssertOK(_Site.Get("Reserve", Site.Encode("HR", "APP01.EU.ACME.EXAMPLE", "db02")))
        Assert.Equal("APP01|EU.ACME.EXAMPLE|APP01.EU.ACME.EXAMPLE" & vbLf & "DB02||DB02", _Site.Sql(
            "SELECT e.Name, s.Domain, s.FQDN FROM ext.Server AS s JOIN dbo.Entity AS e ON e.EntityID = s.EntityID ORDER BY s.EntityID"))
        ' Two environments, CRM and HR, were reserved, so the count is 2 although only two server
        ' rows exist.
        Assert.Equal("2", Count())
    End Sub

    <Fact>
    Public Sub ReserveAtLimitAnswers6AndChangesNothing()
        ' With a maximum of 1, the first Reserve takes the only slot, so HR is refused with code
        ' 6.
        _Site.Sql("UPDATE ext.ProductInstance SET EnvironmentMax = 1")
        _Site.Get("Reserve", Site.Crm)
        Assert.Equal("6", Site.ErrorCode(_Site.Get("Reserve", Hr)))
        ' Releasing CRM frees the slot for HR; CRM's environment row stays, marked released, and
        ' taking it back is then refused at the limit.
        _Site.Get("Release", Site.Crm)
        _Site.Get("Reserve", Hr)
        Assert.Equal("6", Site.ErrorCode(_Site.Get("Reserve", Site.Crm)))
        Assert.Equal("CRM|1" & vbLf & "HR|0", _Site.Sql("SELECT DatabaseName, Released FROM ext.Environment ORDER BY DatabaseName"))
        Assert.Equal("1", Count())
    End Sub

    <Fact>
    Public Sub ReleaseLowersCountOnceAndReserveTakesEnvironmentBack()
        _Site.Get("Reserve", Site.Crm)
        ' The second Release of CRM and the Release of HR, which was never reserved, both still
        ' answer 200 without changing the count.
        AssertOK(_Site.Get("Release", Site.Crm))
        AssertOK(_Site.Get("Release", Site.Crm))
        AssertOK(_Site.Get("Release", Hr))
        Assert.Equal("1|0", _Site.Sql("SELECT Released, (SELECT EnvironmentCount FROM ext.ProductInstance) FROM ext.Environment"))
        _Site.Get("Reserve", Site.Crm)
        ' Reserve takes back the same row rather than adding one: Released returns to 0 and the
        ' count to 1.
        Assert.Equal("0|1", _Site.Sql("SELECT Released, (SELECT EnvironmentCount FROM ext.ProductInstance) FROM ext.Environment"))
    End Sub

    <Fact>
    Public Sub ReleaseNeverTakesCountBelowZero()
        _Site.Get("Reserve", Site.Crm)
        ' The count is zeroed while CRM is still reserved, so the Release below starts from 0 and
        ' must leave it at 0.
        _Site.Sql("UPDATE ext.ProductInstance SET EnvironmentCount = 0")
        _Site.Get("Release", Site.Crm)
        Assert.Equal("0", Count())
    End Sub

    <Fact>
    Public Sub InquireAnswersTrueUntilConfirmedAndAgainAfterLicencesChange()
        _Site.Get("Reserve", Site.Crm)
        Assert.Equal("True", Inquire(Site.Crm))
        ' Confirm with no warnings is what turns Inquire to False.
        Assert.Empty(Site.Result(_Site.Post("Confirm", Site.Crm)).<Warnings>.<string>)
        Assert.Equal("False", Inquire(Site.Crm))
        ' A LicensesUpdated later than the confirmation makes Inquire answer True again.
        _Site.Sql("UPDATE ext.ProductInstance SET LicensesUpdated = '2999-01-01 00:00:00'")
        Assert.Equal("True", Inquire(Site.Crm))
    End Sub

    <Fact>
    Public Sub ConfirmOfUnknownEnvironmentAnswers7()
        ' Confirm on an environment that was never reserved is refused with code 7.
        Assert.Equal("7", Site.ErrorCode(_Site.Post("Confirm", Site.Crm)))
    End Sub

    <Fact>
    Public Sub UnknownInstanceAnswers5AndInstanceWithoutClientAnswers4()
        Dim unknown As String = Site.Encode("CRM", "web01.acme.example", "sql01.acme.example", "no-such-instance")
        ' An InstanceID that matches no instance gives code 5, both for Inquire and for Reserve.
        Assert.Equal("5", Site.ErrorCode(_Site.Get("Inquire", unknown)))
        Assert.Equal("5", Site.ErrorCode(_Site.Get("Reserve", unknown)))
        ' An instance under the contact, whose type carries no client data.
        _Site.Sql("INSERT INTO dbo.Entity SELECT 106, EntityTypeID, 102, 'Orphan', 1 FROM dbo.Entity_Type WHERE CustomID = 'product.instance';
                   INSERT INTO ext.ProductInstance (EntityID, RowID, InstanceID) VALUES (106, 1, 'orphan-1');")
        Dim orphan As String = Site.Encode("CRM", "web01.acme.example", "sql01.acme.example", "orphan-1")
        ' An instance that exists but has no client above it gives code 4 instead.
        Assert.Equal("4", Site.ErrorCode(_Site.Post("Confirm", orphan)))
        Assert.Equal("4", Site.ErrorCode(_Site.Get("Release", orphan)))
    End Sub

End Class
