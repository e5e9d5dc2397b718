Public Class DeleteExpiredLinksTests

    <Fact>
    Public Sub RemovesTheExpiredLinksAndKeepsTheOthers()
        Dim manager As LinkManager = CreateManager()
        Dim expired As String = manager.CreateLink("books\l.pdf", "L", Now.AddDays(1), 24, 2)
        Dim current As String = manager.CreateLink("books\m.pdf", "M", Now.AddDays(1), 24, 2)
        Execute("UPDATE Links SET ValidUntil = @p0 WHERE LinkID = @p1", Now.AddDays(-1), expired)

        manager.DeleteExpiredLinks()

        Assert.Equal(0, Execute("SELECT COUNT(*) FROM Links WHERE LinkID = @p0", expired))
        Assert.Equal(1, Execute("SELECT COUNT(*) FROM Links WHERE LinkID = @p0", current))
    End Sub

End Class
