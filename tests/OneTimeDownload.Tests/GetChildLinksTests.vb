''' <summary>
''' Checks GetChildLinks, which returns a DataSet listing a parent's child links and sets its ByRef
''' status. Both children of the same exclusion set are listed until one is claimed through
''' GetFilePath, after which only the claimed one remains. An unknown parent yields Nothing with
''' Invalid.
''' </summary>
Public Class GetChildLinksTests

    <Fact>
    Public Sub ListsTheChildrenAndAfterAClaimOnlyTheClaimedOne()
        Dim manager As LinkManager = CreateManager()
        Dim later As Date = Now.AddDays(1)
        Dim parentId As String = manager.CreateLink("BookChoice.aspx", "Parent", later, 24, 2)
        Dim first As String = manager.CreateLink("books\j.pdf", "Book J", later, 24, 2, parentId, 1)
        manager.CreateLink("books\k.pdf", "Book K", later, 24, 2, parentId, 1)
        Dim status As LinkStatus

        Dim links As DataSet = manager.GetChildLinks(parentId, "10.0.0.1", status)
        Assert.Equal(LinkStatus.Valid, status)
        Assert.Equal(2, links.Tables(0).Rows.Count)

        ' Claiming J excludes K, its sibling in set 1, which is why the list drops to one row.
        manager.GetFilePath(first, "10.0.0.1", status)
        links = manager.GetChildLinks(parentId, "10.0.0.1", status)
        Assert.Equal(1, links.Tables(0).Rows.Count)
        Assert.Equal(first, links.Tables(0).Rows(0)("LinkID"))
        Assert.Equal("Book J", links.Tables(0).Rows(0)("Description"))
    End Sub

    <Fact>
    Public Sub AnUnknownParentIsInvalid()
        Dim manager As LinkManager = CreateManager()
        Dim status As LinkStatus

        Assert.Null(manager.GetChildLinks(Guid.NewGuid().ToString(), "10.0.0.1", status))
        Assert.Equal(LinkStatus.Invalid, status)
    End Sub

End Class
