Public Class LicenseTests

    <Fact>
    Public Sub ConstructingALinkManagerIsRefusedWithTheLicenseDescription()
        Dim ex As OneTimeDownloadException = Assert.Throws(Of OneTimeDownloadException)(
            Sub()
                Dim manager As New LinkManager("Server=localhost", DatabaseProvider.SqlClient)
            End Sub)

        Assert.Equal(OneTimeDownloadException.OneTimeDownloadExceptionTypes.VerificationError, ex.ExceptionType)
        Assert.Equal("The license could not be verified: No license server granted a license for OneTimeDownload5M10.", ex.Message)
    End Sub

End Class
