Public Class VerifyDBTests

    <Fact>
    Public Sub CreatesTheLinksTableAndLeavesItsRowsOnTheNextCall()
        Dim manager As LinkManager = CreateManager()
        Dim linkId As String = manager.CreateLink("books\a.pdf", "A", Now.AddDays(1), 24, 2)

        manager.VerifyDB()

        Assert.Equal("books\a.pdf", Execute("SELECT Path FROM Links WHERE LinkID = @p0", linkId))
    End Sub

End Class
