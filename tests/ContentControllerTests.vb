Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Search

''' <summary>The controller's calls against the module's schema in MariaDB; each test owns its module ids.</summary>
Public Class ContentControllerTests

    Private ReadOnly ctl As New ContentController

    ''' <summary>
    ''' Empties the module before a test so that rows left by an earlier run do not count. Each test
    ''' uses its own id, 101 to 110, so tests never see each other's rows.
    ''' </summary>
    Private Function Fresh(ByVal moduleId As Integer) As Integer
        Database.Clear(moduleId)
        Return moduleId
    End Function

    ''' <summary>
    ''' Adds a published item created by user 1, titled "Title " plus the locale, and returns the
    ''' ContentId that AddContent gives back. Priority and version default to 1.
    ''' </summary>
    Private Function Add(ByVal moduleId As Integer, ByVal role As String, ByVal locale As String, ByVal content As String, Optional ByVal priority As Integer = 1, Optional ByVal version As Integer = 1) As Integer
        Return ctl.AddContent(New ContentInfo With {.ModuleId = moduleId, .Role = role, .Locale = locale, .Content = content, .Title = "Title " & locale, .Priority = priority, .CreatedBy = 1, .CreatedDate = Date.Now, .IsPublished = True, .Version = version})
    End Function

    <Fact>
    Public Sub AddStoresTheItemAndLogsIt()
        Dim m As Integer = Fresh(101)
        Dim id As Integer = Add(m, "GENERIC", "en-US", "<p>Hello</p>")
        Dim item As ContentInfo = ctl.ListContent(m).FindItemById(id)
        Assert.Equal("<p>Hello</p>", item.Content)
        Assert.Equal("Title en-US", item.Title)
        Assert.True(item.IsPublished)
        ' Adding writes exactly one log entry, CONTENT_ADDED, tied to the new id.
        Dim log As ContentLogInfo = Assert.Single(ctl.GetLogEntries(m, "en-US", "GENERIC"))
        Assert.Equal(Constants.CONTENT_ADDED, log.Comment)
        Assert.Equal(id, log.ContentId)
    End Sub

    <Fact>
    Public Sub AddAsNewVersionLogsTheUsersComment()
        Dim m As Integer = Fresh(102)
        Add(m, "GENERIC", "en-US", "one")
        ' The extra arguments 2 and "typo fixed" log this as CONTENT_NEWVERSION with the user's
        ' comment. It is dated a second after the first item and is expected as logs(0), since the
        ' log lists the newest first.
        ctl.AddContent(New ContentInfo With {.ModuleId = m, .Role = "GENERIC", .Locale = "en-US", .Content = "two", .Priority = 1, .CreatedBy = 2, .CreatedDate = Date.Now.AddSeconds(1), .Version = 2}, 2, "typo fixed")
        Dim logs As List(Of ContentLogInfo) = ctl.GetLogEntries(m, "en-US", "GENERIC")
        Assert.Equal(2, logs.Count)
        Assert.Equal(Constants.CONTENT_NEWVERSION, logs(0).Comment)
        Assert.Equal("typo fixed", logs(0).UserComment)
        Assert.Equal(2, logs(0).CreatedBy)
        Assert.Equal(2, logs(0).Version)
        Assert.Equal("two", logs(0).Content)
    End Sub

    <Fact>
    Public Sub UpdateChangesTheRowAndLogsVisibilityOnlyWhenAsked()
        Dim m As Integer = Fresh(103)
        Dim id As Integer = Add(m, "GENERIC", "en-US", "a")
        Dim item As ContentInfo = ctl.ListContent(m).FindItemById(id)
        item.IsPublished = False
        item.IsFallback = True
        ' With the last argument True, a change of IsPublished is logged as CONTENT_MADE_HIDDEN or
        ' CONTENT_MADE_VISIBLE. The re-read item shows that IsFallback is stored too.
        ctl.UpdateContent(item, 1, "hide it", True)
        item = ctl.ListContent(m).FindItemById(item.ContentId)
        Assert.False(item.IsPublished)
        Assert.True(item.IsFallback)
        Assert.Equal(Constants.CONTENT_MADE_HIDDEN, ctl.GetLogEntries(m, "en-US", "GENERIC")(0).Comment)

        item.IsPublished = True
        ctl.UpdateContent(item, 1, "", True)
        Assert.Equal(Constants.CONTENT_MADE_VISIBLE, ctl.GetLogEntries(m, "en-US", "GENERIC")(0).Comment)

        item.Content = "b"
        ' With False the content is still saved but nothing is logged, so the count stays 3:
        ' added, hidden, visible.
        ctl.UpdateContent(item, 1, "", False)
        Assert.Equal("b", ctl.ListContent(m).FindItemById(item.ContentId).Content)
        Assert.Equal(3, ctl.GetLogEntries(m, "en-US", "GENERIC").Count)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheItem()
        Dim m As Integer = Fresh(104)
        Dim keep As Integer = Add(m, "GENERIC", "en-US", "a")
        ctl.DeleteContent(Add(m, "GENERIC", "de-DE", "b"))
        Assert.Equal(keep, Assert.Single(ctl.ListContent(m).Items).ContentId)
        ' Deleting an item also removes its log entries.
        Assert.Empty(ctl.GetLogEntries(m, "de-DE", "GENERIC"))
    End Sub

    <Fact>
    Public Sub LogListHoldsOnlyThatLocaleAndRoleNewestFirst()
        Dim m As Integer = Fresh(105)
        Add(m, "GENERIC", "en-US", "a")
        Add(m, "GENERIC", "de-DE", "b")
        Add(m, "Subscribers", "en-US", "c")
        Dim newer As Integer = Add(m, "GENERIC", "en-US", "d", 1, 2)
        ' Only the two GENERIC/en-US entries qualify, and the version 2 item added last comes
        ' first.
        Dim logs As List(Of ContentLogInfo) = ctl.GetLogEntries(m, "en-US", "GENERIC")
        Assert.Equal(2, logs.Count)
        Assert.Equal(newer, logs(0).ContentId)
        Assert.All(logs, Sub(l) Assert.Equal("en-US", l.Locale))
    End Sub

    <Fact>
    Public Sub PrioritiesOrderTheListAndTheHighestIsRead()
        Dim m As Integer = Fresh(106)
        Assert.Equal(0, ctl.GetHighestPriority(m))
        Dim low As Integer = Add(m, "Subscribers", "en-US", "s", 1)
        Add(m, "GENERIC", "en-US", "g", 2)
        Add(m, "Subscribers", "de-DE", "s2", 1)
        Assert.Equal(2, ctl.GetHighestPriority(m))
        ' Items are listed by ascending priority, so both priority-1 Subscribers items come before
        ' GENERIC at 2.
        Assert.Equal(New String() {"Subscribers", "Subscribers", "GENERIC"}, ctl.ListContent(m).Items.Select(Function(c) c.Role).ToArray())
        ' Only the en-US Subscribers item moves to 3. The order becomes Subscribers de-DE (1),
        ' GENERIC (2), Subscribers en-US (3), so zero-based index 1 is GENERIC.
        ctl.UpdatePriority(low, 3)
        Assert.Equal(3, ctl.GetHighestPriority(m))
        Assert.Equal("GENERIC", ctl.ListContent(m).GetContent(1).Role)
    End Sub

    <Fact>
    Public Sub ExportThenImportBringsTheSameItemsIntoAnotherModule()
        Dim m As Integer = Fresh(107)
        Dim target As Integer = Fresh(108)
        ' An empty module exports as an empty string.
        Assert.Equal("", ctl.ExportModule(m))
        ' The "&" checks that markup and entities survive the round trip unchanged.
        Add(m, "GENERIC", "en-US", "<p>a & b</p>", 1, 2)
        Add(m, "Subscribers", "de-DE", "<b>c</b>", 2)
        ctl.ImportModule(target, ctl.ExportModule(m), "04.02.01", 2)
        Dim shape = Function(c As ContentInfo) String.Join("|", c.Role, c.Locale, c.Content, c.Title, c.Priority, c.IsPublished, c.Version)
        ' Compares every copied field in list order. CreatedBy is checked apart, because the
        ' import sets it to the importing user, 2.
        Assert.Equal(ctl.ListContent(m).Items.Select(shape).ToArray(), ctl.ListContent(target).Items.Select(shape).ToArray())
        Assert.All(ctl.ListContent(target).Items, Sub(c) Assert.Equal(2, c.CreatedBy))
    End Sub

    <Fact>
    Public Sub SearchIndexesGenericItemsCleanedAndShortened()
        Dim m As Integer = Fresh(109)
        Add(m, "GENERIC", "en-US", "&lt;p&gt;Hello <b>world</b>&lt;/p&gt;")
        Add(m, "Subscribers", "en-US", "secret")
        Add(m, "GENERIC", "de-DE", New String("x"c, 600))
        Dim items As SearchItemInfoCollection = ctl.GetSearchItems(New ModuleInfo With {.ModuleID = m, .ModuleTitle = "News"})
        ' Only GENERIC items are indexed, keyed by locale, de-DE before en-US. The 600-character
        ' text is cut to 500 plus "...". The encoded text is decoded and stripped of tags, so
        ' "&lt;p&gt;Hello <b>world</b>&lt;/p&gt;" becomes "Hello world". The title is the
        ' module's.
        Assert.Equal(New String() {"de-DE", "en-US"}, items.Select(Function(i) i.SearchKey).ToArray())
        Assert.Equal(New String("x"c, 500) & "...", items(0).Content)
        Assert.Equal("Hello world", items(1).Description)
        Assert.Equal("News", items(1).Title)
    End Sub

    ''' <summary>Through the host page, as the host calls it.</summary>
    <Fact>
    Public Sub UpgradeFillsMissingVersionsFor040201Only()
        Dim m As Integer = Fresh(110)
        Dim first As Integer = Add(m, "GENERIC", "en-US", "a")
        Dim second As Integer = Add(m, "GENERIC", "en-US", "b")
        ' Sets both versions to NULL straight in the table, the state the upgrade repairs; 110
        ' here is m.
        Database.Execute("UPDATE Nuntio_Content SET Version = NULL WHERE ModuleId = 110")

        Dim admin As New Site("admin")
        ' Upgrading to 03.04.01 reports success but leaves the missing version, which reads back
        ' as 0. Only 04.02.01 numbers the items 1 and 2, in the order they were added.
        Assert.Contains("Module upgraded sucessfully", admin.Open("/Default.aspx?ctl=Upgrade&version=03.04.01"))
        Assert.Equal(0, ctl.ListContent(m).FindItemById(second).Version)
        Assert.Contains("Module upgraded sucessfully", admin.Open("/Default.aspx?ctl=Upgrade&version=04.02.01"))
        Assert.Equal(1, ctl.ListContent(m).FindItemById(first).Version)
        Assert.Equal(2, ctl.ListContent(m).FindItemById(second).Version)
    End Sub

End Class

''' <summary>SQL that the module itself does not run, to set up a case.</summary>
Friend Module Database
    Sub Execute(ByVal sql As String)
        ' Opens a new connection for each statement, using the site's connection string from the
        ' tests' App.config.
        Using conn As New MySqlConnector.MySqlConnection(TestSettings.Value("connectionStrings/add[@name='SiteSqlServer']/@connectionString")), cmd As New MySqlConnector.MySqlCommand(sql, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Removes a module's content, so that a test starts on an empty module.</summary>
    Sub Clear(ByVal moduleId As Integer)
        ' Deletes through the controller, item by item, so the items' log entries go as well.
        Dim ctl As New ContentController
        For Each c As ContentInfo In ctl.ListContent(moduleId).Items
            ctl.DeleteContent(c.ContentId)
        Next
    End Sub
End Module

''' <summary>
''' The tests' App.config, read as a file: once anything in this process touches HttpRuntime,
''' Mono hands ConfigurationManager the web's configuration instead.
''' </summary>
Friend Module TestSettings
    Private ReadOnly Config As New Xml.XmlDocument

    ''' <summary>
    ''' Loads the file once, on the first call, under a lock on the document. Paths are read below
    ''' /configuration, so an attribute path gives that attribute's text. A path that matches
    ''' nothing makes SelectSingleNode return Nothing, and .Value then throws.
    ''' </summary>
    Function Value(ByVal path As String) As String
        SyncLock Config
            If Config.DocumentElement Is Nothing Then Config.Load(GetType(TestSettings).Assembly.Location & ".config")
        End SyncLock
        Return Config.SelectSingleNode("/configuration/" & path).Value
    End Function
End Module
