Imports System.Text.RegularExpressions

''' <summary>The Edit control and the controls it loads, used over HTTP as an editor (admin) uses them.</summary>
Public Class EditTests

    Private ReadOnly ctl As New ContentController
    ''' <summary>
    ''' Set by Editor and read by Field, Save and the tests, so each test calls Editor first. It is
    ''' the admin's session, with its cookies and the last page it got.
    ''' </summary>
    Private admin As Site

    ''' <summary>Opens the editor of a module without content.</summary>
    Private Function Editor(ByVal moduleId As Integer) As Site
        ' Empties the module, then starts a new admin session on the Edit control in en-US; later
        ' Posts act on this page.
        Database.Clear(moduleId)
        admin = New Site("admin")
        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=" & moduleId)
        Return admin
    End Function

    Private Function Field(ByVal locale As String, ByVal ending As String) As String
        ' Name takes the first field ending in the given part after the locale's tab. So
        ' Field("de-DE", "txtTitle") names the title box of the German tab, not the English one.
        Return admin.Name(ending, "id=""tab_" & locale & """")
    End Function

    ''' <summary>Posts an editor's title, text, published box and comment, then clicks the command.</summary>
    Private Sub Save(ByVal locale As String, ByVal title As String, ByVal text As String, Optional ByVal published As Boolean = True, Optional ByVal comment As String = "", Optional ByVal command As String = "ModuleControl$cmdUpdate")
        ' An unticked box is sent as Nothing, which Post turns into removing the field, as a
        ' browser leaves an unchecked box out.
        admin.Post(command, Site.Change(Field(locale, "txtTitle"), title), Site.Change(Field(locale, "ctlContent"), text),
                   Site.Change(Field(locale, "chkIsPublished"), If(published, "on", Nothing)), Site.Change(Field(locale, "txtComment"), comment))
    End Sub

    Private Function Items(ByVal moduleId As Integer, ByVal locale As String) As List(Of ContentInfo)
        ' Sorted by version, so the last item is that locale's newest version.
        Return ctl.ListContent(moduleId).Items.Where(Function(c) c.Locale = locale).OrderBy(Function(c) c.Version).ToList()
    End Function

    Private Function Shown(ByVal moduleId As Integer, ByVal user As String, Optional ByVal language As String = "en-US") As String
        ' A fresh session for the given user, "" in most tests; returns the module's text without
        ' tags.
        Dim visitor As New Site(user)
        visitor.Open("/Default.aspx?mid=" & moduleId & "&language=" & language)
        Return visitor.ModuleText()
    End Function

    <Fact>
    Public Sub UpdateAddsTheContentOfEachLocale()
        Editor(21)
        ' The editor page is expected to load exactly two scripts from ajax.googleapis.com.
        Assert.Equal(2, Regex.Matches(admin.Html, "src=""https://ajax\.googleapis\.com/").Count)
        ' The en-US box is not changed, so it is posted as the page preset it; the stored item
        ' comes out published.
        admin.Post("ModuleControl$cmdUpdate", Site.Change(Field("en-US", "txtTitle"), "Hello"), Site.Change(Field("en-US", "ctlContent"), "<p>English</p>"),
                   Site.Change(Field("de-DE", "txtTitle"), "Hallo"), Site.Change(Field("de-DE", "ctlContent"), "<p>Deutsch</p>"), Site.Change(Field("de-DE", "chkIsPublished"), "on"))
        Assert.Equal("Hello English", Shown(21, ""))
        Assert.Equal("Hallo Deutsch", Shown(21, "", "de-DE"))
        Dim added As ContentInfo = Assert.Single(Items(21, "en-US"))
        Assert.Equal(New Object() {"GENERIC", 1, True, 1}, New Object() {added.Role, added.Version, added.IsPublished, added.CreatedBy})
        Assert.Equal(Constants.CONTENT_ADDED, Assert.Single(ctl.GetLogEntries(21, "en-US", "GENERIC")).Comment)
        ' A 300-character title shows that the database's "Data too long" error reaches the page.
        Save("en-US", New String("x"c, 300), "<p>English</p>")
        Assert.Contains("Data too long", admin.Html)
    End Sub

    <Fact>
    Public Sub ChangedTextBecomesVersionTwoAndTheHistoryListsTheComment()
        Editor(22)
        Save("en-US", "Title", "first")
        Save("en-US", "Title", "second", comment:="rewritten")
        ' Changed text adds version 2 as the published item and unpublishes version 1, giving {1,
        ' False, 2, True}.
        Assert.Equal(New Object() {1, False, 2, True}, Items(22, "en-US").SelectMany(Function(c) New Object() {c.Version, c.IsPublished}).ToArray())
        Assert.Equal("Title second", Shown(22, ""))
        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=22")
        ' The newest history row is marked active and shows "Today", the editor's display name,
        ' the comment and v2.
        Assert.Matches("nc_history_active"">\s*<td>Today, [^<]+</td>\s*<td>Administrator Account</td>\s*<td>rewritten</td>\s*<td>v2</td>", admin.Html)
        Assert.Contains("<td>Content added</td>", admin.Html)
    End Sub

    <Fact>
    Public Sub UntickingPublishedHidesTheItemAndKeepsItsVersion()
        Editor(23)
        Save("en-US", "Title", "first")
        Save("en-US", "Title", "second")
        ' Only the box changes, so no version 3 is added: the latest row keeps version 2, is
        ' hidden, and the log says so.
        Save("en-US", "Title", "second", published:=False)
        Dim latest As ContentInfo = Items(23, "en-US").Last
        Assert.Equal(New Object() {2, False}, New Object() {latest.Version, latest.IsPublished})
        Assert.Equal(2, Items(23, "en-US").Count)
        Assert.Equal(Constants.CONTENT_MADE_HIDDEN, ctl.GetLogEntries(23, "en-US", "GENERIC")(0).Comment)
        Assert.Equal("", Shown(23, ""))
    End Sub

    <Fact>
    Public Sub TheChosenFallbackLocaleIsShownWhereThePageLocaleHasNoContent()
        Editor(24)
        admin.Post("ModuleControl$cmdUpdate", Site.Change(Field("en-US", "ctlContent"), "english"), Site.Change(Field("en-US", "txtTitle"), "T"),
                   Site.Change(admin.Name("drpFallbackLocale"), "en-US"))
        Assert.True(Assert.Single(Items(24, "en-US")).IsFallback)
        Assert.Equal("T english", Shown(24, "", "de-DE"))
        admin.Post("ModuleControl$cmdUpdate", Site.Change(admin.Name("drpFallbackLocale"), "-1"))
        Assert.False(Assert.Single(Items(24, "en-US")).IsFallback)
        Assert.Equal("", Shown(24, "", "de-DE"))
    End Sub

    <Fact>
    Public Sub UpdateAndExitAndCancelReturnToThePage()
        Editor(25)
        ' Post finds a command by the ending of its name, so the short name works. Leaving the
        ' editor drops the tabs and shows the page with the saved text.
        Save("en-US", "Title", "saved", command:="cmdUpdateExit")
        Assert.DoesNotContain("nc_tabs", admin.Html)
        Assert.Equal("Title Edit Content saved", admin.ModuleText())
        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=25")
        ' Cancel goes back without storing the changed text.
        Save("en-US", "Title", "not saved", command:="cmdCancel")
        Assert.Equal("Title Edit Content saved", admin.ModuleText())
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheContentOfTheRoleAndReturns()
        Editor(26)
        ' A Subscribers item added directly, to check that Delete keeps other roles.
        ctl.AddContent(New ContentInfo With {.ModuleId = 26, .Role = "Subscribers", .Locale = "en-US", .Content = "kept", .Priority = 1, .CreatedBy = 1, .CreatedDate = Date.Now, .IsPublished = True, .Version = 1})
        Save("en-US", "Title", "generic")
        Save("de-DE", "Titel", "allgemein")
        ' Delete removes the GENERIC content of both locales and returns to the page.
        admin.Post("ModuleControl$cmdDelete")
        Assert.Equal("kept", Assert.Single(ctl.ListContent(26).Items).Content)
        Assert.Equal("Content Edit Content", admin.ModuleText())
    End Sub

    <Fact>
    Public Sub HistoryLoadsAnOlderVersionIntoTheEditorAndDeletesAVersion()
        Editor(27)
        Save("en-US", "Title", "one")
        Save("en-US", "Title", "two")
        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=27")
        ' Load puts version one's text into the editor and marks its history row active. The regex
        ' takes the first row holding "v1" without crossing a row end.
        admin.Post("cmdLoad")
        Assert.Equal("one", admin.Fields()(Field("en-US", "ctlContent")))
        Assert.Contains("nc_history_active", Regex.Match(admin.Html, "<tr class=""[^""]*"">(?:(?!</tr>).)*v1", RegexOptions.Singleline).Value)

        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=27")
        ' Deleting the history row named ctl01 removes version one, leaving only "two".
        admin.Post("rptHistory$ctl01$cmdDelete")
        Assert.Equal("two", Assert.Single(Items(27, "en-US")).Content)
    End Sub

    <Fact>
    Public Sub OptionsChooseTheRoleMoveItsContentUpAndDownAndDeleteIt()
        Editor(28)
        Save("en-US", "Title", "for everyone")
        ' Choosing Subscribers reloads the editor empty. The item saved next gets priority 2,
        ' after GENERIC's 1, and with GENERIC ahead a member still sees its text.
        admin.Post("cboRoles", Site.Change(admin.Name("cboRoles"), "Subscribers"))
        Assert.Equal("", admin.Fields()(Field("en-US", "ctlContent")))
        Save("en-US", "Abo", "for subscribers")
        Assert.Equal(New String() {"GENERIC|1", "Subscribers|2"}, ctl.ListContent(28).Items.Select(Function(c) c.Role & "|" & c.Priority).ToArray())
        Assert.Equal("Title for everyone", Shown(28, "member"))

        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=28")
        ' cmdUp puts Subscribers first, so the member sees it while the "" visitor keeps GENERIC;
        ' cmdDown undoes it.
        admin.Post("cmdUp")
        Assert.Equal("Abo for subscribers", Shown(28, "member"))
        Assert.Equal("Title for everyone", Shown(28, ""))
        admin.Post("cmdDown")
        Assert.Equal("Title for everyone", Shown(28, "member"))

        ' After cmdDown the grid's row ctl02 is Subscribers again, so only GENERIC remains.
        admin.Post("grdContent$ctl02$cmdDeleteRole")
        Assert.Equal("GENERIC", Assert.Single(ctl.ListContent(28).Items).Role)
    End Sub

    <Fact>
    Public Sub PreferencesShowAllLocalesAndPreselectTheDefaultFallback()
        Try
            Editor(29)
            ' No fr-FR tab at first; saving "all" adds it and makes de-DE the preselected
            ' fallback.
            Assert.DoesNotContain("id=""tab_fr-FR""", admin.Html)
            admin.Post("cmdUpdatePreferences", Site.Change(admin.Name("rblShowLocales"), "all"), Site.Change(admin.Name("drpFallbackLocalePref"), "de-DE"))
            Assert.Contains("id=""tab_fr-FR""", admin.Html)
            Assert.Equal("de-DE", admin.Fields()(admin.Name("drpFallbackLocale")))
            Assert.Equal("all", admin.Fields()(admin.Name("rblShowLocales")))
        Finally
            ' The preferences are stored in user 1's profile rows. Deleting them even when an
            ' assert fails keeps the other editor tests on the default view.
            Database.Execute("DELETE FROM Profile WHERE UserId = 1")
        End Try
    End Sub

End Class
