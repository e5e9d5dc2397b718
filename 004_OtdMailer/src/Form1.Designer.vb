Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents OpenMailTemplate As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpenList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpenTemplate As System.Windows.Forms.MenuItem
    Friend WithEvents cmdMail As System.Windows.Forms.Button
    Friend WithEvents OpenMailList As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblSent As System.Windows.Forms.Label
    Friend WithEvents grpMessage As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents txtTemplate As System.Windows.Forms.TextBox
    Friend WithEvents grpRecipients As System.Windows.Forms.GroupBox
    Friend WithEvents lstOutgoing As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtemail As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtsmtpserver As System.Windows.Forms.TextBox
    Friend WithEvents txtFrom As System.Windows.Forms.TextBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OpenMailTemplate = New System.Windows.Forms.OpenFileDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuOpenList = New System.Windows.Forms.MenuItem
        Me.mnuOpenTemplate = New System.Windows.Forms.MenuItem
        Me.cmdMail = New System.Windows.Forms.Button
        Me.OpenMailList = New System.Windows.Forms.OpenFileDialog
        Me.lblSent = New System.Windows.Forms.Label
        Me.grpMessage = New System.Windows.Forms.GroupBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtFrom = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSubject = New System.Windows.Forms.TextBox
        Me.txtTemplate = New System.Windows.Forms.TextBox
        Me.txtsmtpserver = New System.Windows.Forms.TextBox
        Me.grpRecipients = New System.Windows.Forms.GroupBox
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtemail = New System.Windows.Forms.TextBox
        Me.lstOutgoing = New System.Windows.Forms.ListBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.grpMessage.SuspendLayout()
        Me.grpRecipients.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenMailTemplate
        '
        Me.OpenMailTemplate.Filter = "Text files|*.txt|HTML files|*.htm;*.html"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOpenList, Me.mnuOpenTemplate})
        Me.mnuFile.Text = "File"
        '
        'mnuOpenList
        '
        Me.mnuOpenList.Index = 0
        Me.mnuOpenList.Text = "Open Email List"
        '
        'mnuOpenTemplate
        '
        Me.mnuOpenTemplate.Index = 1
        Me.mnuOpenTemplate.Text = "Open Message File"
        '
        'cmdMail
        '
        Me.cmdMail.Location = New System.Drawing.Point(460, 248)
        Me.cmdMail.Name = "cmdMail"
        Me.cmdMail.Size = New System.Drawing.Size(72, 24)
        Me.cmdMail.TabIndex = 4
        Me.cmdMail.Text = "Send Mail"
        '
        'OpenMailList
        '
        Me.OpenMailList.Filter = "Text files|*.txt"
        '
        'lblSent
        '
        Me.lblSent.Location = New System.Drawing.Point(12, 252)
        Me.lblSent.Name = "lblSent"
        Me.lblSent.Size = New System.Drawing.Size(432, 16)
        Me.lblSent.TabIndex = 3
        '
        'grpMessage
        '
        Me.grpMessage.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label5, Me.txtFrom, Me.Label4, Me.Label1, Me.txtSubject, Me.txtTemplate, Me.txtsmtpserver})
        Me.grpMessage.Location = New System.Drawing.Point(8, 52)
        Me.grpMessage.Name = "grpMessage"
        Me.grpMessage.Size = New System.Drawing.Size(264, 188)
        Me.grpMessage.TabIndex = 1
        Me.grpMessage.TabStop = False
        Me.grpMessage.Text = "Message"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 44)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 23)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "From"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(40, 44)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(88, 20)
        Me.txtFrom.TabIndex = 3
        Me.txtFrom.Text = ""
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 23)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "SMTP Server"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(132, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 23)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Subject"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(176, 44)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(80, 20)
        Me.txtSubject.TabIndex = 5
        Me.txtSubject.Text = ""
        '
        'txtTemplate
        '
        Me.txtTemplate.Location = New System.Drawing.Point(8, 72)
        Me.txtTemplate.Multiline = True
        Me.txtTemplate.Name = "txtTemplate"
        Me.txtTemplate.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtTemplate.Size = New System.Drawing.Size(248, 104)
        Me.txtTemplate.TabIndex = 6
        Me.txtTemplate.Text = ""
        '
        'txtsmtpserver
        '
        Me.txtsmtpserver.Location = New System.Drawing.Point(80, 16)
        Me.txtsmtpserver.Name = "txtsmtpserver"
        Me.txtsmtpserver.Size = New System.Drawing.Size(176, 20)
        Me.txtsmtpserver.TabIndex = 1
        Me.txtsmtpserver.Text = ""
        '
        'grpRecipients
        '
        Me.grpRecipients.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdAdd, Me.Label2, Me.txtemail, Me.lstOutgoing})
        Me.grpRecipients.Location = New System.Drawing.Point(280, 52)
        Me.grpRecipients.Name = "grpRecipients"
        Me.grpRecipients.Size = New System.Drawing.Size(252, 188)
        Me.grpRecipients.TabIndex = 2
        Me.grpRecipients.TabStop = False
        Me.grpRecipients.Text = "Recipients"
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(192, 20)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(52, 28)
        Me.cmdAdd.TabIndex = 2
        Me.cmdAdd.Text = "Add"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 23)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Email:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtemail
        '
        Me.txtemail.Location = New System.Drawing.Point(44, 24)
        Me.txtemail.Name = "txtemail"
        Me.txtemail.Size = New System.Drawing.Size(140, 20)
        Me.txtemail.TabIndex = 1
        Me.txtemail.Text = ""
        '
        'lstOutgoing
        '
        Me.lstOutgoing.Location = New System.Drawing.Point(8, 56)
        Me.lstOutgoing.Name = "lstOutgoing"
        Me.lstOutgoing.Size = New System.Drawing.Size(236, 121)
        Me.lstOutgoing.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(520, 40)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "This sample application demonstrates how to create a Windows forms application th" & _
        "at uses the FreeEbookExample web service to retrieve a list of unique links to s" & _
        "end a mailing to a list of email addresses. The link will be inserted within a """ & _
        "{0}"" in the text message."
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(536, 275)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label3, Me.grpRecipients, Me.grpMessage, Me.lblSent, Me.cmdMail})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "One Time Download Mailing Example"
        Me.grpMessage.ResumeLayout(False)
        Me.grpRecipients.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
