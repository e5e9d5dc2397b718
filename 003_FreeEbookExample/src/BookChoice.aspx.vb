Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lists the book links that share the incoming parent link ID so the reader can pick one. A
''' refused link goes to the error page instead.
''' </summary>
Public Class BookChoice
    Inherits System.Web.UI.Page
    Protected WithEvents lblChoose As System.Web.UI.WebControls.Label
    Protected WithEvents lblChosen As System.Web.UI.WebControls.Label
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel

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
        ' Every visit must check the link again, so this page is never served from a cache.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)

        Dim ds As DataSet
        Dim dr As DataRow
        Dim strConnection As String
        Dim olp As Ralnorix.OneTimeDownload.DatabaseProvider
        Dim ls As Ralnorix.OneTimeDownload.LinkStatus
        Dim strLinkId As String

        Try
            ' A missing LinkID gives Nothing, and ToString then throws. That is handled as an
            ' invalid link.
            strLinkId = Request("LinkID").ToString
        Catch ex As Exception
            ErrorTransfer(Ralnorix.OneTimeDownload.LinkStatus.Invalid)
            Exit Sub
        End Try

        strConnection = Application("ConnectionString").ToString

        olp = CType(Application("ConnectionType"), Ralnorix.OneTimeDownload.DatabaseProvider)

        Dim lm As Ralnorix.OneTimeDownload.LinkManager
        Try
            lm = New Ralnorix.OneTimeDownload.LinkManager(strConnection, olp)

            ' ls is set by reference with the result of checking this ID against the client
            ' address.
            ds = lm.GetChildLinks(strLinkId, Request.UserHostAddress, ls)
        Catch   'an error occured generating the object
            ' Any failure creating the manager or reading the links is reported as a database
            ' error.
            ls = Ralnorix.OneTimeDownload.LinkStatus.Exception
        End Try

        If ls <> Ralnorix.OneTimeDownload.LinkStatus.Valid Then
            ErrorTransfer(ls)
        Else
            ' Zero rows means no child links remain, which is shown as expired. One row hides the
            ' choose prompt, and several rows hide the chosen prompt.
            Select Case ds.Tables(0).Rows.Count
                Case 0  'no links. Problem
                    ErrorTransfer(Ralnorix.OneTimeDownload.LinkStatus.Expired)
                Case 1  'One link, default to that one
                    lblChoose.Visible = False
                Case Else 'more than one link
                    lblChosen.Visible = False
            End Select

            'Now loop through all of the links that matched our incoming ID
            Dim hl As HyperLink
            For Each dr In ds.Tables(0).Rows
                ' Each row supplies the LinkID and Description columns of one book link.
                hl = lm.GetHyperLink(dr("LinkID").ToString, dr("Description").ToString, Nothing)
                Panel1.Controls.Add(New LiteralControl("<p>"))
                Panel1.Controls.Add(hl)
                Panel1.Controls.Add(New LiteralControl("</p>"))
            Next
        End If
    End Sub

    Private Sub ErrorTransfer(ByVal ls As Ralnorix.OneTimeDownload.LinkStatus)
        ' This session key must match the one the error page reads.
        Session("OTDLinkStatus") = ls  'transfer the status to the error page
        Server.Transfer("LinkInvalidChoice.aspx", False)
    End Sub
End Class
