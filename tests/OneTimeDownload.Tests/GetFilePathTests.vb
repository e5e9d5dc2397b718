''' <summary>
''' Checks GetFilePath, which claims a link for a requesting address and reports the outcome through
''' its ByRef status: the stored path with Valid, or Nothing with Invalid, IpLimited or Expired.
''' Each test builds a fresh manager and uses Execute to read or rewrite Links rows. This lets it
''' check side effects such as the recorded address, the moved ValidUntil and excluded siblings.
''' </summary>
Public Class GetFilePathTests

    <Fact>
    Public Sub AValidClaimReturnsThePathAndAnUnknownIdIsInvalid()
        Dim manager As LinkManager = CreateManager()
        Dim linkId As String = manager.CreateLink("books\c.pdf", "C", Now.AddDays(1), 24, 2)
        ' Status starts as Exception so the Valid check below proves the call wrote it.
        Dim status As LinkStatus = LinkStatus.Exception

        Assert.Equal("books\c.pdf", manager.GetFilePath(linkId, "10.0.0.1", status))
        Assert.Equal(LinkStatus.Valid, status)
        Assert.Equal("10.0.0.1", Execute("SELECT RequestingIPs FROM Links WHERE LinkID = @p0", linkId))

        Assert.Null(manager.GetFilePath(Guid.NewGuid().ToString(), "10.0.0.1", status))
        Assert.Equal(LinkStatus.Invalid, status)
    End Sub

    <Fact>
    Public Sub ASecondAddressIsLimitedWhileTheFirstStillPasses()
        Dim manager As LinkManager = CreateManager()
        ' MaxIPs is 1: the first address to claim takes the only slot, and any other is refused
        ' while that one keeps passing.
        Dim linkId As String = manager.CreateLink("books\d.pdf", "D", Now.AddDays(1), 24, 1)
        Dim status As LinkStatus

        manager.GetFilePath(linkId, "10.0.0.1", status)
        Assert.Null(manager.GetFilePath(linkId, "10.0.0.2", status))
        Assert.Equal(LinkStatus.IpLimited, status)

        Assert.Equal("books\d.pdf", manager.GetFilePath(linkId, "10.0.0.1", status))
        Assert.Equal(LinkStatus.Valid, status)

        ' The same limit holds for IPv6 addresses.
        linkId = manager.CreateLink("books\d.pdf", "D", Now.AddDays(1), 24, 1)
        manager.GetFilePath(linkId, "::1", status)
        Assert.Null(manager.GetFilePath(linkId, "fe80::2", status))
        Assert.Equal(LinkStatus.IpLimited, status)
    End Sub

    <Fact>
    Public Sub ALinkPastItsValidUntilIsExpired()
        Dim manager As LinkManager = CreateManager()
        Dim linkId As String = manager.CreateLink("books\e.pdf", "E", Now.AddDays(1), 24, 2)
        ' CreateLink refuses past dates, so expiry is forced in the table.
        Execute("UPDATE Links SET ValidUntil = @p0 WHERE LinkID = @p1", Now.AddHours(-1), linkId)
        Dim status As LinkStatus

        Assert.Null(manager.GetFilePath(linkId, "10.0.0.1", status))
        Assert.Equal(LinkStatus.Expired, status)
    End Sub

    <Fact>
    Public Sub TheFirstClaimStartsTheActiveWindow()
        Dim manager As LinkManager = CreateManager()
        ' The link is valid for 30 days but active for 2 hours, so the first claim pulls
        ' ValidUntil down to about now plus 2 hours; the window below allows two minutes before
        ' and one after for time spent between claim and check.
        Dim linkId As String = manager.CreateLink("books\f.pdf", "F", Now.AddDays(30), 2, 2)
        Dim status As LinkStatus

        manager.GetFilePath(linkId, "10.0.0.1", status)

        Dim validUntil As Date = CDate(Execute("SELECT ValidUntil FROM Links WHERE LinkID = @p0", linkId))
        Assert.InRange(validUntil, Now.AddHours(2).AddMinutes(-2), Now.AddHours(2).AddMinutes(1))
        Assert.NotNull(Execute("SELECT FirstRequest FROM Links WHERE LinkID = @p0", linkId))
    End Sub

    <Fact>
    Public Sub ClaimingAChildExcludesItsSiblingsOfTheSameSet()
        Dim manager As LinkManager = CreateManager()
        Dim later As Date = Now.AddDays(1)
        Dim parentId As String = manager.CreateLink("BookChoice.aspx", "Parent", later, 24, 2)
        Dim chosen As String = manager.CreateLink("books\g.pdf", "G", later, 24, 2, parentId, 1)
        Dim sibling As String = manager.CreateLink("books\h.pdf", "H", later, 24, 2, parentId, 1)
        ' Set 2 differs from the chosen link's set 1, so this link stays claimable after G is
        ' claimed while H does not.
        Dim otherSet As String = manager.CreateLink("books\i.pdf", "I", later, 24, 2, parentId, 2)
        Dim status As LinkStatus

        manager.GetFilePath(chosen, "10.0.0.1", status)

        Assert.Null(manager.GetFilePath(sibling, "10.0.0.1", status))
        Assert.Equal(LinkStatus.Invalid, status)
        status = LinkStatus.Valid
        Assert.Equal("books\i.pdf", manager.GetFilePath(otherSet, "10.0.0.1", status))
        Assert.Equal(LinkStatus.Valid, status)
    End Sub

End Class
