''' <summary>
''' The host starts the plug-in, which sets up its data, and Inquire answers over HTTP.
''' </summary>
<Collection("site")>
Public NotInheritable Class StartTests

    Private ReadOnly _Site As Site

    Public Sub New(site As Site)
        _Site = site
        site.Reset()
    End Sub

    <Fact>
    Public Sub PluginSetsUpItsListsAndExtensions()
        ' The sorted CustomIDs are the two server roles plus file.server, and the product ids that
        ' licences carry.
        Assert.Equal("data.server|file.server|impex|platform|web.server",
                     _Site.Sql("SELECT group_concat(CustomID, '|') FROM (SELECT CustomID FROM dbo.SelectionListItem ORDER BY CustomID)"))
        Assert.Equal("9", _Site.Sql("SELECT count(*) FROM dbo.Extension"))
    End Sub

    <Fact>
    Public Sub InquireOfUnknownEnvironmentAnswersTrueWithWarning()
        ' An environment that was never reserved gets True with a warning, not an error code.
        Dim result As XElement = Site.Result(_Site.Get("Inquire", Site.Crm))
        Assert.Equal("True", result.<Content>.Value)
        Assert.Equal({"Environment not found."}, result.<Warnings>.<string>.Select(Function(w) w.Value))
    End Sub

    <Fact>
    Public Sub UndecodableDataAnswers400WithCode3()
        ' Text that is not base64 XML is refused with code 3.
        Assert.Equal("3", Site.ErrorCode(_Site.Get("Inquire", "not encoded")))
    End Sub

End Class
