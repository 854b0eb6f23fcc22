''' <summary>
''' Statistics reported by an installation for its environment.
''' </summary>
<Collection("site")>
Public NotInheritable Class StatisticsTests


    Private ReadOnly _Site As Site

    Public Sub New(site As Site)
        _Site = site
        site.Reset()
    End Sub

    ''' <summary>A report of the CRM environment: one login in range, one not, and the plug-ins.</summary>
    Private Shared Function Report(ParamArray plugins() As String) As String
        ' Only the jdoe login lies within the stored date range; the unset login is dropped. Each
        ' plug-in is given as "Name Version" and split at the space.
        Dim statistics As XElement =
            <Statistics>
                <PlatformVersion>6.2.0.80</PlatformVersion>
                <ApplicationName>Acme CRM Live</ApplicationName>
                <ApplicationURL>https://crm.acme.example/</ApplicationURL>
                <ServerHostMemory>17179869184</ServerHostMemory>
                <SQLServerVersion>16.0</SQLServerVersion>
                <FullUserCount>12</FullUserCount>
                <Logins>
                    <ElixirLoginData><Name>jdoe</Name><Department>Sales</Department><Login>2026-12-14T08:30:00</Login></ElixirLoginData>
                    <ElixirLoginData><Name>never</Name><Department>IT</Department><Login>0001-01-01T00:00:00</Login></ElixirLoginData>
                </Logins>
                <Plugins>
                    <%= plugins.Select(Function(p) <ElixirPluginData><Name><%= p.Split(" "c)(0) %></Name><Version><%= p.Split(" "c)(1) %></Version></ElixirPluginData>) %>
                </Plugins>
            </Statistics>
        ' The Statistics element rides inside the ElixirData of the CRM environment.
        Return Site.Encode("CRM", "web01.acme.example", "sql01.acme.example", statistics:=statistics)
    End Function

    Private Function Stored() As String
        ' Joins three counts, for example "123" means one Statistics row, two logins and three
        ' plug-ins.
        Return _Site.Sql("SELECT count(*) FROM ext.Statistics") & _Site.Sql("SELECT count(*) FROM ext.LoginStatistics") &
               _Site.Sql("SELECT count(*) FROM ext.PluginStatistics")
    End Function

    <Fact>
    Public Sub StatisticsAreStoredForReservedEnvironment()
        _Site.Get("Reserve", Site.Crm)
        Assert.Empty(Site.Result(_Site.Post("Statistics", Report("Mail 1.0"))).<Warnings>.<string>)
        ' The environment entity is renamed to the reported ApplicationName, and the missing
        ' ReadonlyUserCount is stored as NULL, so IS NULL gives 1.
        Assert.Equal("Acme CRM Live|6.2.0.80|https://crm.acme.example/|17179869184|16.0|12|1", _Site.Sql(
            "SELECT e.Name, s.PlatformVersion, s.ApplicationURL, s.ServerHostMemory, s.SQLServerVersion, s.FullUserCount,
             s.ReadonlyUserCount IS NULL FROM ext.Statistics AS s JOIN dbo.Entity AS e ON e.EntityID = s.EntityID"))
        Assert.Equal("jdoe|Sales|2026-12-14 08:30:00", _Site.Sql("SELECT Name, Department, LoginDate FROM ext.LoginStatistics"))
        Assert.Equal("Mail|1.0", _Site.Sql("SELECT Name, Version FROM ext.PluginStatistics"))
    End Sub

    <Fact>
    Public Sub NextReportBringsPluginsInLineAndAddsLogins()
        _Site.Get("Reserve", Site.Crm)
        _Site.Post("Statistics", Report("Mail 1.0", "Jobs 2.1", "Fax 1.0"))
        ' Plug-ins are matched by name regardless of case: "mail 1.1" updates Mail but keeps its
        ' stored name, Fax is removed, and Sms is added.
        _Site.Post("Statistics", Report("mail 1.1", "Jobs 2.1", "Sms 3.0"))
        Assert.Equal("Jobs|2.1" & vbLf & "Mail|1.1" & vbLf & "Sms|3.0", _Site.Sql("SELECT Name, Version FROM ext.PluginStatistics ORDER BY Name"))
        ' There is still one Statistics row, but each report adds its in-range login, which gives
        ' 2, and there are three plug-ins.
        Assert.Equal("123", Stored())
    End Sub

    <Fact>
    Public Sub UnknownOrReleasedEnvironmentGetsOnlyWarning()
        ' An unknown environment and a released one each get their own warning with a 200 answer.
        Assert.Equal({"Environment not found."}, Site.Result(_Site.Post("Statistics", Report("Mail 1.0"))).<Warnings>.<string>.Select(Function(w) w.Value))
        _Site.Get("Reserve", Site.Crm)
        _Site.Get("Release", Site.Crm)
        Assert.Equal({"Environment has been released."}, Site.Result(_Site.Post("Statistics", Report("Mail 1.0"))).<Warnings>.<string>.Select(Function(w) w.Value))
        ' Neither report stores anything.
        Assert.Equal("000", Stored())
    End Sub

End Class
