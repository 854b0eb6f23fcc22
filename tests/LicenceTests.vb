''' <summary>
''' Issue and Generate: signed licences of the sample instance's current licence terms.
''' </summary>
<Collection("site")>
Public NotInheritable Class LicenceTests


    Private ReadOnly _Site As Site

    Public Sub New(site As Site)
        _Site = site
        site.Reset()
    End Sub

    ''' <summary>The licences of an encoded ElixirLicenses.</summary>
    Private Shared Function Licences(encoded As String) As List(Of XElement)
        ' Decodes the base64 XML, then parses the LicenseXML text of each ElixirLicense as its own
        ' element; with no licences the list is empty.
        Return Site.Decode(encoded).<ElixirLicense>.Select(Function(l) XElement.Parse(l.<LicenseXML>.Value)).ToList()
    End Function

    <Fact>
    Public Sub IssueSendsSignedLicencesOfCurrentTerms()
        Dim result As XElement = Site.Result(_Site.Post("Issue", Site.Crm))
        Dim sent As List(Of XElement) = Licences(result.<Content>.Value)
        ' The licences come in a fixed order, platform first, and each one ends in a Signature
        ' element.
        Assert.Equal({"platform", "impex"}, sent.Select(Function(l) l.<product>.@id))
        Assert.All(sent, Sub(l) Assert.Equal("Signature", l.Elements().Last().Name.LocalName))

        Dim platform As XElement = sent(0)
        ' The platform terms carry their own issue and expiry dates; the environment host is
        ' upper-cased, as Reserve stores it.
        Assert.Equal("2026-12-01|2027-11-30|ACME-001|Acme Ltd|Jane Doe|jane.doe@acme.example|acme-prod-1|WEB01.ACME.EXAMPLE|CRM|True|25|10",
                     String.Join("|", platform.<issued>.Value, platform.<expiration>.Value, platform.<client>.@id, platform.<client>.@name,
                                 platform.<client>.@contact, platform.<client>.@email, platform.<instance>.@id,
                                 platform.<environment>.@host, platform.<environment>.@database,
                                 platform.<jobs-module>.Value, platform.<max-users>.Value, platform.<max-users-read-only>.Value))

        ' The impex terms have no dates and no contact.
        Dim impex As XElement = sent(1)
        ' Terms without dates are issued today and expire 14 days later, and a missing contact or
        ' email is written as n/a.
        Assert.Equal(String.Join("|", Date.Today.ToString("yyyy-MM-dd"), Date.Today.AddDays(14).ToString("yyyy-MM-dd"), "n/a|n/a|5|3"),
                     String.Join("|", impex.<issued>.Value, impex.<expiration>.Value, impex.<client>.@contact, impex.<client>.@email,
                                 impex.<max-templates>.Value, impex.<max-translations>.Value))
        ' Issue reserves the environment as it goes: the count moves from 0 to 1.
        Assert.Equal("1", _Site.Sql("SELECT EnvironmentCount FROM ext.ProductInstance"))
    End Sub

    <Fact>
    Public Sub TermsWithoutProductOrNotCurrentAreSkipped()
        ' Adds two terms under instance 103: entity 106 with no LicenseType, and entity 107 with
        ' entity 104's type but not Current.
        _Site.Sql("INSERT INTO dbo.Entity SELECT EntityID, EntityTypeID, 103, 'Old terms', 1 FROM (SELECT 106 AS EntityID UNION SELECT 107), dbo.Entity_Type WHERE CustomID = 'product.license';
                   INSERT INTO ext.ProductLicense (EntityID, RowID, LicenseType, [Current]) VALUES (106, 1, NULL, 1);
                   INSERT INTO ext.ProductLicense (EntityID, RowID, LicenseType, [Current]) SELECT 107, 1, LicenseType, 0 FROM ext.ProductLicense WHERE EntityID = 104;")
        ' Neither added term produces a licence, so the two sample licences remain.
        Assert.Equal(2, Licences(Site.Result(_Site.Post("Issue", Site.Crm)).<Content>.Value).Count)
    End Sub

    <Fact>
    Public Sub IssueAtLimitWarnsAndSendsNoLicences()
        ' At the maximum of 3, Issue still answers 200, but it gives a warning instead of an error
        ' code, sends an empty licence list and stores no environment.
        _Site.Sql("UPDATE ext.ProductInstance SET EnvironmentCount = 3")
        Dim result As XElement = Site.Result(_Site.Post("Issue", Site.Crm))
        Assert.Equal({"Environment limit reached."}, result.<Warnings>.<string>.Select(Function(w) w.Value))
        Assert.Empty(Licences(result.<Content>.Value))
        Assert.Equal("0", _Site.Sql("SELECT count(*) FROM ext.Environment"))
    End Sub

    <Fact>
    Public Sub GenerateDownloadsLicencesAsFile()
        Dim response As HttpResponseMessage = _Site.Get("Generate", Site.Crm)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("application/octet-stream", response.Content.Headers.ContentType.MediaType)
        ' Generate answers with a file download instead of an encoded ElixirResult.
        Assert.Equal("licenses.licx", response.Content.Headers.ContentDisposition.FileName)
        ' The UTF-8 byte order mark is trimmed so that the text decodes as base64.
        Dim file As String = response.Content.ReadAsStringAsync().Result.Trim(ChrW(&HFEFF))
        Assert.Equal({"platform", "impex"}, Licences(file).Select(Function(l) l.<product>.@id))
        ' Exactly one .licx file in the shared folder of the data directory holds the same
        ' content.
        Assert.Single(IO.Directory.GetFiles(IO.Path.Combine(_Site.Data, "shared"), "*.licx"), Function(f) IO.File.ReadAllText(f).Trim(ChrW(&HFEFF)) = file)
    End Sub

    <Fact>
    Public Sub GenerateRefusesReleasedEnvironmentAndNewOneAtLimit()
        _Site.Get("Reserve", Site.Crm)
        _Site.Get("Release", Site.Crm)
        ' Unlike Reserve, Generate does not take back a released environment; it refuses with code
        ' 8.
        Assert.Equal("8", Site.ErrorCode(_Site.Get("Generate", Site.Crm)))
        _Site.Sql("UPDATE ext.ProductInstance SET EnvironmentCount = 3")
        ' At the limit, a new environment is refused with code 6, as Reserve refuses it.
        Assert.Equal("6", Site.ErrorCode(_Site.Get("Generate", Site.Encode("HR", "web01.acme.example", "sql01.acme.example"))))
    End Sub

End Class
