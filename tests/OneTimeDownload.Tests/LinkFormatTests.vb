Imports System.IO
Imports System.Web

Public Class LinkFormatTests

    <Fact>
    Public Sub LinksPointAtOtdAspxUnlessTheBaseUrlIsAPage()
        Dim manager As LinkManager = CreateManager()

        Assert.Equal("otd.aspx?LinkID=id1", manager.GetSimpleLink("id1", ""))
        Assert.Equal("http://localhost/app/otd.aspx?LinkID=id1", manager.GetSimpleLink("id1", "http://localhost/app"))
        Assert.Equal("http://localhost/app/Bookchoice.aspx?LinkID=id1", manager.GetSimpleLink("id1", "http://localhost/app/Bookchoice.aspx"))
    End Sub

    <Fact>
    Public Sub AnchorsEncodeTheirTextAndHyperLinksKeepIt()
        Dim manager As LinkManager = CreateManager()

        Assert.Equal("<a href=""http://localhost/app/otd.aspx?LinkID=id1"">Tom &amp; Jerry</a>", manager.GetALink("id1", "Tom & Jerry", "http://localhost/app/"))
        Assert.Equal("<a href=""otd.aspx?LinkID=id1"">id1</a>", manager.GetALink("id1", "", ""))

        Dim link As UI.WebControls.HyperLink = manager.GetHyperLink("id1", "Tom & Jerry", "")
        Assert.Equal("otd.aspx?LinkID=id1", link.NavigateUrl)
        Assert.Equal("Tom & Jerry", link.Text)
    End Sub

    <Fact>
    Public Sub SendTheFileTakesTheContentTypeFromMimeMap()
        Dim manager As LinkManager = CreateManager()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "OTD-Books-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Book.PDF"), "%PDF")
        File.WriteAllText(Path.Combine(folder, "book.xyz"), "data")

        Dim response As New HttpResponse(New StringWriter())
        manager.SendTheFile(Path.Combine(folder, "Book.PDF"), response)
        Assert.Equal("application/pdf", response.ContentType)

        response = New HttpResponse(New StringWriter())
        manager.SendTheFile(Path.Combine(folder, "book.xyz"), response)
        Assert.Equal("application/octet-stream", response.ContentType)

        Assert.Throws(Of FileLoadException)(Sub() manager.SendTheFile(Path.Combine(folder, "missing.pdf"), New HttpResponse(New StringWriter())))
    End Sub

End Class
