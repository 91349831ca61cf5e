''' <summary>The View control and the host's calls of the business controller, over HTTP on the started site.</summary>
Public Class ViewTests

    Private ReadOnly ctl As New ContentController

    Private Sub Content(ByVal moduleId As Integer, ByVal role As String, ByVal locale As String, ByVal text As String, ByVal priority As Integer, Optional ByVal fallback As Boolean = False, Optional ByVal published As Boolean = True)
        ' The title is "Title " plus the text, so ModuleText shows, for example, "Title for
        ' everyone for everyone".
        ctl.AddContent(New ContentInfo With {.ModuleId = moduleId, .Role = role, .Locale = locale, .Content = text, .Title = "Title " & text, .Priority = priority, .CreatedBy = 1, .CreatedDate = Date.Now, .IsPublished = published, .IsFallback = fallback, .Version = 1})
    End Sub

    ''' <summary>
    ''' Clear returns the id, so a test can clear a module and name it in one statement.
    ''' </summary>
    Private Function Clear(ByVal moduleId As Integer) As Integer
        Database.Clear(moduleId)
        Return moduleId
    End Function

    <Fact>
    Public Sub VisitorSeesTheFirstRoleTheyAreInInThePageLocaleElseItsFallback()
        Dim m As Integer = Clear(11)
        Content(m, "Subscribers", "en-US", "members only", 1)
        ' This fr-FR fallback is unpublished; the de-DE visit below shows that it is not chosen
        ' for a Subscribers member.
        Content(m, "Subscribers", "fr-FR", "membres", 1, published:=False, fallback:=True)
        Content(m, "GENERIC", "en-US", "for everyone", 2, fallback:=True)
        Content(m, "GENERIC", "de-DE", "fuer alle", 2)

        Dim anonymous As New Site("")
        anonymous.Open("/Default.aspx?mid=11")
        ' With no language in the URL, the anonymous visitor gets the GENERIC fallback item.
        Assert.Equal("Title for everyone for everyone", anonymous.ModuleText())
        anonymous.Open("/Default.aspx?mid=11&language=de-DE")
        Assert.Equal("Title fuer alle fuer alle", anonymous.ModuleText())

        Dim member As New Site("member")
        member.Open("/Default.aspx?mid=11&language=en-US")
        Assert.Equal("Title members only members only", member.ModuleText())
        member.Open("/Default.aspx?mid=11&language=de-DE")
        ' The member has no published Subscribers item for de-DE, so the GENERIC de-DE item is
        ' shown.
        Assert.Equal("Title fuer alle fuer alle", member.ModuleText())
        Content(m, "Subscribers", "en-US", "members fallback", 1, fallback:=True)
        member.Open("/Default.aspx?mid=11")
        ' Once a published Subscribers fallback exists, the member gets it when no language is
        ' given.
        Assert.Equal("Title members fallback members fallback", member.ModuleText())
    End Sub

    <Fact>
    Public Sub WithoutContentTheModuleIsHiddenExceptForEditors()
        Dim m As Integer = Clear(12)
        ' With no content, an anonymous visitor gets no container at all.
        Assert.DoesNotContain("Container", New Site("").Open("/Default.aspx?mid=12"))
        Dim admin As New Site("admin")
        admin.Open("/Default.aspx?mid=12")
        ' An editor still sees a placeholder title and body, plus the edit link checked next.
        Assert.Equal("Content Edit Content", admin.ModuleText())
        Assert.Contains("ctl=Edit&amp;mid=12", admin.Html)
    End Sub

    <Fact>
    Public Sub TheHostExportsImportsAndSearchesThroughTheController()
        Dim source As Integer = Clear(13)
        Dim target As Integer = Clear(14)
        Content(source, "GENERIC", "en-US", "<b>bold</b> words", 1)
        Dim admin As New Site("admin")
        ' The Export page HTML-encodes its result inside the HostResult pre element, and after
        ' decoding it must equal ExportModule's output exactly.
        Dim xml As String = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(admin.Open("/Default.aspx?mid=13&ctl=Export"), "<pre id=""HostResult"">(.*?)</pre>").Groups(1).Value)
        Assert.Equal(ctl.ExportModule(source), xml)

        admin.Open("/Default.aspx?mid=14&ctl=Import")
        admin.Post("cmdImport", Site.Change(admin.Name("txtImport"), xml))
        ' The Import page reproduces the markup exactly in the empty target module, as a single
        ' item.
        Assert.Equal("<b>bold</b> words", Assert.Single(ctl.ListContent(target).Items).Content)

        ' The search result shows the locale and the text without its markup.
        Assert.Contains("en-US: Content: bold words", admin.Open("/Default.aspx?mid=13&ctl=Search"))
        ' A member gets no HostResult from the Export page.
        Assert.DoesNotContain("HostResult", New Site("member").Open("/Default.aspx?mid=13&ctl=Export"))
    End Sub

End Class
