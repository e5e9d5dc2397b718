Imports System.IO

Public Class DesktopTests

    <Fact>
    Public Sub TheReadmeViewerShowsReadmeRtfAndTheLicenseLine()
        Dim started As String = Environment.CurrentDirectory
        Try
            ' The viewer reads Readme.rtf from the current directory, so pointing it at the
            ' viewer's source folder lets it load the real file.
            Environment.CurrentDirectory = Path.Combine(RepositoryRoot(), "001_OTDReadme", "src")
            Using viewer As New OTDReadme.RalnorixReadme()
                viewer.Show()
                Assert.Equal("OneTimeDownload is not licensed", Find(Of Label)(viewer, "lblDemoExpiration").Text)
                Assert.StartsWith("One Time Download", Find(Of RichTextBox)(viewer, "rtReadme").Text)
            End Using

            ' The temp folder is expected to hold no Readme.rtf, so the viewer shows its load
            ' error instead of the text.
            Environment.CurrentDirectory = Path.GetTempPath()
            Using viewer As New OTDReadme.RalnorixReadme()
                viewer.Show()
                Assert.StartsWith("Error occurred loading Readme.rtf file. ", Find(Of RichTextBox)(viewer, "rtReadme").Text)
            End Using
        Finally
            Environment.CurrentDirectory = started
        End Try
    End Sub

    <Fact>
    Public Sub TheMailersAddAddsATypedAddressOnce()
        ' Each check lives in FormDriver so the same steps can drive any mailer form whose
        ' controls share these names.
        AssertAddAddsATypedAddressOnce(New OtdMailer.Form1())
    End Sub

    <Fact>
    Public Sub TheMailersSendMailMailsEachNewAddressItsLink()
        ' The namespace is the prefix expected in the SOAP action the mailer sends for
        ' GetBookLink.
        AssertSendMailMailsEachNewAddressItsLink(New OtdMailer.Form1(), "http://onetimedownload.example/")
    End Sub

    <Fact>
    Public Sub TheMailersSendMailGoesOnPastAFailureAndWantsAMessageFile()
        AssertSendMailGoesOnPastAFailureAndWantsAMessageFile(New OtdMailer.Form1())
    End Sub

End Class
