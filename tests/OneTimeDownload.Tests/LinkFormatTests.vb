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

    <Fact>
    Public Sub APageInTheSiteIsRedirectedToByItsUrl()
        Dim manager As LinkManager = CreateManager()
        Dim site As String = Path.Combine(Path.GetTempPath(), "OTD-Site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(site, "Pages"))
        File.WriteAllText(Path.Combine(site, "Pages", "Choice.aspx"), "<html></html>")
        AppDomain.CurrentDomain.SetData(".appPath", site & Path.DirectorySeparatorChar)
        AppDomain.CurrentDomain.SetData(".appVPath", "/app")
        Try
            Assert.Equal("/app/Pages/Choice.aspx", RedirectOf(manager, Path.Combine(site, "Pages", "Choice.aspx")))
            Dim outside As String = Path.Combine(Path.GetTempPath(), "OTD-Page-" & Guid.NewGuid().ToString("N") & ".htm")
            File.WriteAllText(outside, "<html></html>")
            Assert.Throws(Of FileLoadException)(Function() RedirectOf(manager, outside))
        Finally
            AppDomain.CurrentDomain.SetData(".appPath", Nothing)
            AppDomain.CurrentDomain.SetData(".appVPath", Nothing)
        End Try
    End Sub

    Private Function RedirectOf(ByVal manager As LinkManager, ByVal page As String) As String
        Dim response As New HttpResponse(New StringWriter())
        Dim context As New HttpContext(New HttpRequest("otd.aspx", "http://localhost/app/otd.aspx", "LinkID=id1"), response)
        manager.SendTheFile(page, response)
        Return response.RedirectLocation
    End Function

End Class
