Imports DotNetNuke.Common.Utilities

Public Class ContentCollectionTests

    ''' <summary>
    ''' Builds a bare item for the lookups. Ids, module and content stay unset, and the priority is
    ''' 1 unless one is given.
    ''' </summary>
    Private Shared Function Item(ByVal role As String, ByVal locale As String, ByVal version As Integer, ByVal published As Boolean, Optional ByVal priority As Integer = 1) As ContentInfo
        Return New ContentInfo With {.Role = role, .Locale = locale, .Version = version, .IsPublished = published, .Priority = priority}
    End Function

    ''' <summary>
    ''' Fills the collection through SetList in the given order, which the first-match and
    ''' first-of-role cases depend on.
    ''' </summary>
    Private Shared Function Collection(ByVal ParamArray items() As ContentInfo) As ContentCollection
        Dim coll As New ContentCollection
        coll.SetList(items.ToList())
        Return coll
    End Function

    <Fact>
    Public Sub FindItemPrefersAPublishedMatchThenTheFirstMatch()
        Dim draft As ContentInfo = Item("GENERIC", "en-US", 1, False)
        Dim published As ContentInfo = Item("generic", "EN-us", 2, True)
        Dim coll As ContentCollection = Collection(Item("Subscribers", "en-US", 1, True), draft, published)

        ' Role and locale match ignoring case, so the "generic"/"EN-us" item counts. With no
        ' version, or with Null.NullInteger, the published item wins over the earlier draft. An
        ' explicit version 1 returns the draft although it is unpublished.
        Assert.Same(published, coll.FindItem("en-US", "GENERIC"))
        Assert.Same(published, coll.FindItem("en-US", "GENERIC", Null.NullInteger))
        Assert.Same(draft, coll.FindItem("en-US", "GENERIC", 1))
        ' With no published match, the first match in list order is returned. An unknown locale
        ' gives Nothing.
        Assert.Same(draft, Collection(draft, Item("GENERIC", "en-US", 2, False)).FindItem("en-US", "GENERIC"))
        Assert.Null(coll.FindItem("de-DE", "GENERIC"))
    End Sub

    <Fact>
    Public Sub GetNextVersionFollowsTheHighestVersionOfRoleAndLocale()
        Dim coll As ContentCollection = Collection(Item("GENERIC", "en-US", 1, False), Item("GENERIC", "en-US", 2, True), Item("GENERIC", "de-DE", 1, True))
        ' Only GENERIC/en-US counts, ignoring case: the highest version 2 gives 3 and the de-DE
        ' item is ignored. A pair with no items starts at 1.
        Assert.Equal(3, coll.GetNextVersion("generic", "en-us"))
        Assert.Equal(1, coll.GetNextVersion("Subscribers", "en-US"))
        Assert.Equal(4, Collection(Item("GENERIC", "en-US", 3, True)).GetNextVersion("GENERIC", "en-US"))
    End Sub

    <Fact>
    Public Sub GetNextPriorityKeepsAKnownRoleAndAppendsANewOne()
        Dim coll As ContentCollection = Collection(Item("GENERIC", "en-US", 1, True, 2), Item("Subscribers", "en-US", 1, True, 5))
        ' A role already present keeps its priority, so GENERIC stays 2. A new role goes after the
        ' highest, 5 + 1 = 6, and an empty collection gives 1.
        Assert.Equal(2, coll.GetNextPriority("GENERIC"))
        Assert.Equal(6, coll.GetNextPriority("Registered Users"))
        Assert.Equal(1, Collection().GetNextPriority("GENERIC"))
    End Sub

    <Fact>
    Public Sub GetRoleContentUniqueKeepsTheFirstItemOfEachRoleInListOrder()
        Dim first As ContentInfo = Item("Subscribers", "de-DE", 1, True)
        Dim second As ContentInfo = Item("GENERIC", "en-US", 1, True)
        ' Roles compare ignoring case, so the "subscribers" and de-DE GENERIC items are dropped as
        ' repeats.
        Dim unique As List(Of ContentInfo) = Collection(first, Item("subscribers", "en-US", 1, True), second, Item("GENERIC", "de-DE", 1, True)).GetRoleContentUnique()
        Assert.Equal(New ContentInfo() {first, second}, unique.ToArray())
    End Sub

End Class
