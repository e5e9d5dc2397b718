Partial Class RalnorixReadme
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents rtReadme As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ClientLicense1 As Ralnorix.MachineLicense.ClientLicense
    Friend WithEvents lblDemoExpiration As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.rtReadme = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblDemoExpiration = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.ClientLicense1 = New Ralnorix.MachineLicense.ClientLicense(Me.components)
        Me.SuspendLayout()
        '
        'rtReadme
        '
        Me.rtReadme.Location = New System.Drawing.Point(12, 64)
        Me.rtReadme.Name = "rtReadme"
        Me.rtReadme.ReadOnly = True
        Me.rtReadme.Size = New System.Drawing.Size(568, 204)
        Me.rtReadme.TabIndex = 0
        Me.rtReadme.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(568, 32)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Thank you for your interest in Fabrikam's product for .NET. Please review this do" & _
        "cumentation for latest news and updates not incorporated into the manual."
        '
        'lblDemoExpiration
        '
        Me.lblDemoExpiration.Location = New System.Drawing.Point(12, 44)
        Me.lblDemoExpiration.Name = "lblDemoExpiration"
        Me.lblDemoExpiration.Size = New System.Drawing.Size(316, 16)
        Me.lblDemoExpiration.TabIndex = 2
        Me.lblDemoExpiration.Text = "This DEMO edition expires in {0} days"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(258, 276)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Close"
        '
        'ClientLicense1
        '
        Me.ClientLicense1.ApplicationName = Nothing
        Me.ClientLicense1.CustomData = Nothing
        Me.ClientLicense1.LicenseServers = Nothing
        Me.ClientLicense1.PublicKey = Nothing
        Me.ClientLicense1.ResourceName = ""
        '
        'RalnorixReadme
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(590, 307)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdClose, Me.lblDemoExpiration, Me.Label1, Me.rtReadme})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "RalnorixReadme"
        Me.Text = "Readme"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
