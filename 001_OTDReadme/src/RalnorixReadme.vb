''' <summary>
''' Displays a readme document and reports the license state of OneTimeDownload. On load it points
''' the license component at the OneTimeDownload resource, loads the readme into the rich text box,
''' then calls DoVerify to write the status label. The Close button simply closes the form.
''' </summary>
Public Class RalnorixReadme

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "License constants"
    'License constants
    Const OTDDEMORESOURCE As String = "OneTimeDownload5M10"
    Const INIDEMORESOURCE As String = "IniFileTool5M10"
    Const INSTALLDEMORESOURCE As String = "InstallHelper5M10"
    Const LGDEMORESOURCE As String = "LineGraph5M10"
#End Region

#Region "Lic Data"
    Dim ApplicationName As String
#End Region

#Region "General Functions"

    <STAThread()> Public Shared Sub Main()
        Application.Run(New RalnorixReadme)
    End Sub

    Private Sub RalnorixReadme_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This is set before DoVerify runs, which calls VerifyLicense on this same component.
        ClientLicense1.ResourceName = OTDDEMORESOURCE
        ApplicationName = "OneTimeDownload"
        Try
            ' A relative path resolves against the current working directory, so the file is
            ' looked for one level above it, not necessarily beside the executable.
            rtReadme.LoadFile("..\Readme.rtf")
        Catch ex As Exception
            ' On a load failure the message replaces the readme text, and license verification
            ' still runs.
            rtReadme.Text = "Error occurred loading Readme.rtf file. " & ex.Message
        End Try

        DoVerify()

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    Private Sub DoVerify()
        Dim stat As Ralnorix.MachineLicense.ValidationStatus
        stat = ClientLicense1.VerifyLicense(True)

        ' Licensed is checked first, and DemoVersion only when that is false. For example, an
        ' unlicensed demo with 7 days left shows "This DEMO edition expires in 7 days."
        If ClientLicense1.Licensed Then
            lblDemoExpiration.Text = ApplicationName & " is licensed"
        Else
            If ClientLicense1.DemoVersion Then
                lblDemoExpiration.Text = "This DEMO edition expires in " & ClientLicense1.DemoDaysRemaining.ToString & " days."
            Else
                lblDemoExpiration.Text = ApplicationName & " is not licensed"
            End If
        End If

    End Sub

#End Region

End Class
