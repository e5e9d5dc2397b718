Imports System.Web

''' <summary>
''' Shows one message label, chosen from the link status that ErrorTransfer stored in session state.
''' </summary>
Public Class LinkInvalid
    Inherits System.Web.UI.Page
    Protected WithEvents lblLinkInvalid As System.Web.UI.WebControls.Label
    Protected WithEvents lblExpired As System.Web.UI.WebControls.Label
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerError As System.Web.UI.WebControls.Label
    Protected WithEvents lblExcluded As System.Web.UI.WebControls.Label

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Response.Cache.SetCacheability(HttpCacheability.NoCache)

        Dim ls As Ralnorix.OneTimeDownload.LinkStatus

        Try
            ' Reads the key written by ErrorTransfer on the choice and download pages.
            ls = CType(Session("OTDLinkStatus"), Ralnorix.OneTimeDownload.LinkStatus)
        Catch ex As Exception
            ' A failed read is shown as an invalid link.
            ls = Ralnorix.OneTimeDownload.LinkStatus.Invalid ' Link transfer data can't be data had expired.
        End Try

        Select Case ls
            ' Valid makes no message label visible.
            Case Ralnorix.OneTimeDownload.LinkStatus.Valid

            Case Ralnorix.OneTimeDownload.LinkStatus.Excluded
                lblExcluded.Visible = True

            Case Ralnorix.OneTimeDownload.LinkStatus.Expired
                lblExpired.Visible = True

            Case Ralnorix.OneTimeDownload.LinkStatus.Invalid
                lblLinkInvalid.Visible = True

            ' IpLimited is the status shown through lblIP.
            Case Ralnorix.OneTimeDownload.LinkStatus.IpLimited
                lblIP.Visible = True

            Case Ralnorix.OneTimeDownload.LinkStatus.Exception
                lblServerError.Visible = True

        End Select
    End Sub

End Class
