Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

''' <summary>ContentProcessor's tokens and file links, through the View and Edit controls and as another module calls it.</summary>
Public Class TokenTests

    ''' <summary>
    ''' Shared by the helpers and assertions: it seeds content directly and reads back what the Edit
    ''' control stored.
    ''' </summary>
    Private ReadOnly ctl As New ContentController

    ''' <summary>
    ''' Database.Clear runs first, so the module holds exactly one published GENERIC en-US item
    ''' afterwards, whatever earlier runs left.
    ''' </summary>
    Private Sub Content(ByVal moduleId As Integer, ByVal text As String)
        Database.Clear(moduleId)
        ctl.AddContent(New ContentInfo With {.ModuleId = moduleId, .Role = "GENERIC", .Locale = "en-US", .Content = text, .Title = "Tokens", .Priority = 1, .CreatedBy = 1, .CreatedDate = Date.Now, .IsPublished = True, .Version = 1})
    End Sub

    ''' <summary>
    ''' The user name selects the visitor, and an empty string opens the page anonymously; the page
    ''' is always requested in en-US.
    ''' </summary>
    Private Shared Function View(ByVal moduleId As Integer, ByVal user As String) As String
        Dim visitor As New Site(user)
        Return visitor.Open("/Default.aspx?language=en-US&mid=" & moduleId)
    End Function

    <Fact>
    Public Sub AnImageSavedInTheEditorIsStoredAsAFileTokenAndShownAsItsPath()
        ' The GUID in "N" format makes the file name unique per run, so the copy below never meets
        ' an existing file.
        Dim name As String = "pic-" & Guid.NewGuid().ToString("N") & ".gif"
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/site/images/blank.gif"), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.site/Portals/0", name))
        Content(31, "old")
        Dim admin As New Site("admin")
        admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=31")
        ' The en-US editor field gets three images, but only the first points into the portal
        ' folder; the other two must come back unchanged.
        admin.Post("ModuleControl$cmdUpdate", Site.Change(admin.Name("ctlContent", "id=""tab_en-US"""), "<p><img src=""/Portals/0/" & name & """ /><img src='b.gif' /><img src="""" /></p>"))

        Dim stored As String = ctl.ListContent(31).FindItem("en-US", "GENERIC").Content
        ' The anchored pattern requires the stored text to differ only in the first src, which
        ' becomes [PORTALFILEID=n]. If there is no match, the empty group makes CInt throw and the
        ' test fails.
        Dim id As Integer = CInt(Regex.Match(stored, "^<p><img src=""\[PORTALFILEID=(\d+)\]"" /><img src='b.gif' /><img src="""" /></p>$").Groups(1).Value)
        Assert.Equal(name, New DotNetNuke.Services.FileSystem.FileController().GetFileById(id, 0).FileName)
        ' The View control turns the token back into the portal-relative path.
        Assert.Contains("<img src=""/Portals/0/" & name & """ /><img src='b.gif' /><img src="""" />", View(31, ""))
        ' The Edit control shows the path again, HTML-encoded, rather than the stored token.
        Assert.Contains("&lt;img src=&quot;/Portals/0/" & name & "&quot; /&gt;", admin.Open("/Default.aspx?language=en-US&ctl=Edit&mid=31"))

        ' Module 2 gets the stored token plus an id of 999999 that has no file; the asserts below
        ' expect links with Site.Root prefixed, and /images/blank.gif for the second.
        Content(2, stored & "<img src=""[PORTALFILEID=999999]"" />")
        Dim absolute As String = View(2, "")
        Assert.Contains("<img src=""" & Site.Root & "/Portals/0/" & name & """ />", absolute)
        Assert.Contains("<img src=""" & Site.Root & "/images/blank.gif"" />", absolute)
    End Sub

    <Fact>
    Public Sub PageModeReplacesTheTokensForTheVisitor()
        Content(32, "[USER:firstname]|[USER:username]|[USER:email]|[PORTAL:name]|[PORTAL:email]|[CURRENTDATE:short]|[DAYTIME:server]|[DAYTIME:user]|[TIME:server]|[LOGINOUT]|[PROFILELINK]|[Unknown:thing]|[CLOCK]|[CLOCK:server]")
        ' The expected server clock is UTC shifted by 60 minutes; the time assert also accepts one
        ' minute earlier.
        Dim serverTime As Date = Date.UtcNow.AddMinutes(60)
        Dim member As String = View(32, "member")
        ' The lazy match runs from the first name up to the unknown token. Split by "|", indexes 0
        ' to 7 are the text tokens, 8 the server time, 9 LOGINOUT and 10 PROFILELINK.
        Dim parts As String() = Regex.Match(member, "Mia\|.*?\|\[Unknown:thing\]").Value.Split("|"c)
        ' Both DAYTIME tokens give the same greeting; for example, hour 13 gives "Good afternoon".
        Dim greeting As String = If(serverTime.Hour < 12, "Good morning", If(serverTime.Hour < 18, "Good afternoon", "Good evening"))
        Assert.Equal(New String() {"Mia", "member", "mia@example.com", "Nuntio Portal", "portal@example.com", Date.Now.ToString("d", New CultureInfo("en-US")), greeting, greeting},
                     parts.Take(8).ToArray())
        Assert.Contains(parts(8), {serverTime, serverTime.AddMinutes(-1)}.Select(Function(t) t.ToString("t", New CultureInfo("en-US"))))
        Assert.Equal("<a href=""/Admin/Security/Logoff.aspx?tabid=1&portalid=0"">Logoff</a>", parts(9))
        Assert.Equal("<a href=""/Default.aspx?tabid=1&ctl=Profile&mid=32&UserID=2"">Profile</a>", parts(10))
        ' [CLOCK] and [CLOCK:server] each render one span whose id is built from module id 32.
        Assert.Equal(2, Regex.Matches(member, "<span id=""32_pncClock"">").Count)

        ' For an anonymous visitor the user tokens become "Guest", and Login and Register links
        ' replace Logoff and Profile; the unknown token stays literal in both cases.
        Dim anonymous As String = View(32, "")
        Assert.Contains("Guest|Guest|Guest|Nuntio Portal|", anonymous)
        Assert.Contains("|<a href=""/Default.aspx?tabid=1&ctl=Login&mid=32"">Login</a>|<a href=""/Default.aspx?tabid=1&ctl=Register&mid=32"">Register</a>|[Unknown:thing]|", anonymous)
    End Sub

    <Fact>
    Public Sub UserTimeAddsTheDaylightShiftOfTheServer()
        ' The server's zone is switched to one in daylight saving now: Berlin in the northern summer, else Sydney.
        Dim zone As String = If(TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin").IsDaylightSavingTime(Date.UtcNow), "Europe/Berlin", "Australia/Sydney")
        ' Besides the TimeZoneInfo cache, the legacy TimeZone class keeps this private static
        ' field, and it is reset so the new TZ takes effect.
        Dim cached As Reflection.FieldInfo = GetType(TimeZone).GetField("currentTimeZone", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim before As String = Environment.GetEnvironmentVariable("TZ")
        Try
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData() : cached.SetValue(Nothing, Nothing)
            Dim reader As New UserInfo With {.UserID = 2}
            ' ContentProcessor is built directly, the way another module calls it, in "page" mode
            ' for module 34.
            Dim processor As New ContentProcessor(reader, "[TIME:user]", "page", "", "", New PortalSettings, 34, New Hashtable)
            processor.Process()
            ' Berlin and Sydney both shift by one hour in daylight saving, so the expected user
            ' time is UTC plus 60 minutes, or one minute earlier.
            Dim shifted As Date = Date.UtcNow.AddMinutes(60)
            Assert.Contains(processor.ParsedContent, {shifted, shifted.AddMinutes(-1)}.Select(Function(t) t.ToShortTimeString))
        Finally
            ' The Finally block restores TZ and clears both caches again, even when the assertion
            ' fails, so later tests see the original zone.
            Environment.SetEnvironmentVariable("TZ", before)
            TimeZoneInfo.ClearCachedData() : cached.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub NewsletterModeKeepsUserTokensAndDropsTheLinks()
        Dim portal As New PortalSettings With {.PortalId = 0, .PortalName = "Letters"}
        Dim reader As New UserInfo With {.UserID = 2, .Username = "member", .FirstName = "Mia"}
        ' This string mixes a user token, a portal token and both link tokens in "newsletter"
        ' mode.
        Dim processor As New ContentProcessor(reader, "Dear [USER:firstname], [PORTAL:name] [LOGINOUT][PROFILELINK]!", "newsletter", "", "", portal, 33, New Hashtable)
        processor.Process()
        ' In newsletter mode the USER token stays literal, PORTAL is replaced and both link tokens
        ' become empty, which leaves the space before "!".
        Assert.Equal("Dear [USER:firstname], Letters !", processor.ParsedContent)
    End Sub

End Class
