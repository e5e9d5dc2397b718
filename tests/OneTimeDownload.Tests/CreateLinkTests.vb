Imports Ralnorix.OneTimeDownload.OneTimeDownloadException

Public Class CreateLinkTests

    <Fact>
    Public Sub ReturnsAGuidAndStoresTheLink()
        Dim manager As LinkManager = CreateManager()
        ' The parent is created first because a child's parent ID must name an existing link that
        ' is neither excluded nor itself a child; the child's last argument, 1, is its exclusion
        ' set.
        Dim parentId As String = manager.CreateLink("BookChoice.aspx", "Parent", Now.AddDays(1), 24, 2)

        Dim linkId As String = manager.CreateLink("books\b.pdf", "Child", Now.AddDays(1), 12, 3, parentId, 1)

        Dim parsed As Guid
        Assert.True(Guid.TryParse(linkId, parsed))
        Assert.Equal(parentId, Execute("SELECT ParentID FROM Links WHERE LinkID = @p0", linkId))
        ' The expected 3S is a Short literal, because the value read back is compared as an object
        ' and a boxed Integer 3 would not equal it.
        Assert.Equal(3S, Execute("SELECT MaxIPs FROM Links WHERE LinkID = @p0", linkId))
    End Sub

    <Fact>
    Public Sub RefusesInvalidValuesWithTheirExceptionTypes()
        Dim manager As LinkManager = CreateManager()
        Dim later As Date = Now.AddDays(1)

        ' Each call changes one argument from a valid baseline of a future date, 24 active hours
        ' and 2 IPs, so each refusal traces to one rule: a past date, exclusion set -2, zero
        ' hours, zero IPs.
        AssertRefused(OneTimeDownloadExceptionTypes.InvalidActiveDate, Function() manager.CreateLink("x", "x", Now.AddDays(-1), 24, 2))
        AssertRefused(OneTimeDownloadExceptionTypes.BadExclusionSet, Function() manager.CreateLink("x", "x", later, 24, 2, Nothing, -2))
        AssertRefused(OneTimeDownloadExceptionTypes.BadActiveHours, Function() manager.CreateLink("x", "x", later, 0, 2))
        AssertRefused(OneTimeDownloadExceptionTypes.BadMaxIPs, Function() manager.CreateLink("x", "x", later, 24, 0))
    End Sub

    <Fact>
    Public Sub RefusesAParentThatIsMissingExcludedOrItselfAChild()
        Dim manager As LinkManager = CreateManager()
        Dim later As Date = Now.AddDays(1)
        Dim parentId As String = manager.CreateLink("p", "Parent", later, 24, 2)
        Dim childId As String = manager.CreateLink("c", "Child", later, 24, 2, parentId, 1)
        Dim excludedId As String = manager.CreateLink("e", "Excluded", later, 24, 2)
        ' Excluded is set straight in the table, so this parent exists but carries the flag.
        Execute("UPDATE Links SET Excluded = 1 WHERE LinkID = @p0", excludedId)

        AssertRefused(OneTimeDownloadExceptionTypes.ParentMissing, Function() manager.CreateLink("x", "x", later, 24, 2, Guid.NewGuid().ToString(), 1))
        AssertRefused(OneTimeDownloadExceptionTypes.ParentExcluded, Function() manager.CreateLink("x", "x", later, 24, 2, excludedId, 1))
        ' childId already has a parent, so naming it as a parent nests parents.
        AssertRefused(OneTimeDownloadExceptionTypes.NestedParents, Function() manager.CreateLink("x", "x", later, 24, 2, childId, 1))
    End Sub

    Private Sub AssertRefused(ByVal expected As OneTimeDownloadExceptionTypes, ByVal create As Func(Of String))
        Dim ex As OneTimeDownloadException = Assert.Throws(Of OneTimeDownloadException)(Function() create())
        Assert.Equal(expected, ex.ExceptionType)
    End Sub

End Class
