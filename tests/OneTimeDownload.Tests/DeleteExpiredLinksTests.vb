Imports System.Globalization
Imports System.Threading

Public Class DeleteExpiredLinksTests

    <Fact>
    Public Sub RemovesTheExpiredLinksAndKeepsTheOthers()
        Dim manager As LinkManager = CreateManager()
        Dim expired As String = manager.CreateLink("books\l.pdf", "L", Now.AddDays(1), 24, 2)
        Dim current As String = manager.CreateLink("books\m.pdf", "M", Now.AddDays(1), 24, 2)
        ' CreateLink refuses a past date, so expiry is forced by writing ValidUntil directly.
        Execute("UPDATE Links SET ValidUntil = @p0 WHERE LinkID = @p1", Now.AddDays(-1), expired)

        manager.DeleteExpiredLinks()

        Assert.Equal(0, Execute("SELECT COUNT(*) FROM Links WHERE LinkID = @p0", expired))
        Assert.Equal(1, Execute("SELECT COUNT(*) FROM Links WHERE LinkID = @p0", current))
    End Sub

    <Fact>
    Public Sub ADayFirstCultureStoresAndComparesTheRightDates()
        ' The culture belongs to the whole thread, so it is saved here and restored in Finally for
        ' whatever runs next on this thread.
        Dim started As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' en-GB writes dates day first; if a date went through text in the other order it
            ' would be stored as a different day or fail, and either the delete or the range check
            ' below would catch it.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
            Dim manager As LinkManager = CreateManager()
            Dim validUntil As Date = Now.AddDays(2)
            Dim expired As String = manager.CreateLink("books\n.pdf", "N", validUntil, 24, 2)
            Dim current As String = manager.CreateLink("books\o.pdf", "O", validUntil, 24, 2)
            Execute("UPDATE Links SET ValidUntil = @p0 WHERE LinkID = @p1", Now.AddDays(-1), expired)

            manager.DeleteExpiredLinks()

            Assert.Equal(0, Execute("SELECT COUNT(*) FROM Links WHERE LinkID = @p0", expired))
            Dim stored As Date = CDate(Execute("SELECT ValidUntil FROM Links WHERE LinkID = @p0", current))
            ' A minute either side is allowed instead of exact equality with the value passed in.
            Assert.InRange(stored, validUntil.AddMinutes(-1), validUntil.AddMinutes(1))
        Finally
            Thread.CurrentThread.CurrentCulture = started
        End Try
    End Sub

End Class
