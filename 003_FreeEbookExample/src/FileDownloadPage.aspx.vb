Imports System.Web

Public Class FileDownloadPage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Checks the link against this client address, then streams the file it names into the
    ''' response.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Cache.SetCacheability(HttpCacheability.NoCache)

        Dim strConnection As String
        Dim olp As Ralnorix.OneTimeDownload.DatabaseProvider
        Dim strLinkId As String

        Try
            strLinkId = Request("LinkID").ToString
        Catch ex As Exception
            ErrorTransfer(Ralnorix.OneTimeDownload.LinkStatus.Invalid)
            Exit Sub
        End Try

        strConnection = Application("ConnectionString").ToString

        olp = CType(Application("ConnectionType"), Ralnorix.OneTimeDownload.DatabaseProvider)

        Try
            With New Ralnorix.OneTimeDownload.LinkManager(strConnection, olp)

                Dim strPath As String
                Dim ls As Ralnorix.OneTimeDownload.LinkStatus

                ' ls is set by reference. The path is used only when ls is Valid.
                strPath = .GetFilePath(strLinkId, Request.UserHostAddress, ls)

                If ls <> Ralnorix.OneTimeDownload.LinkStatus.Valid Then
                    ' Server.Transfer ends the request with ThreadAbortException, which the
                    ' Catch below lets pass, so SendTheFile is not reached.
                    ErrorTransfer(ls)    'handle the problems
                    Exit Sub
                End If

                .SendTheFile(strPath, Response)
            End With

        Catch ex As Threading.ThreadAbortException
            ' Server.Transfer and Response.End end the request this way; that is no failure.
        Catch
            ErrorTransfer(Ralnorix.OneTimeDownload.LinkStatus.Exception)
        End Try
    End Sub

    Private Sub ErrorTransfer(ByVal ls As Ralnorix.OneTimeDownload.LinkStatus)
        ' This session key must match the one the error page reads.
        Session("OTDLinkStatus") = ls  'transfer the status to the error page
        Server.Transfer("LinkInvalidChoice.aspx", False)
    End Sub

End Class
