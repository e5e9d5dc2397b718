' Sends one templated email to each address in a list, putting a fresh one-time download link into
' each body. Opening a template loads the text and HTML files that share its base name. Opening a
' list fills the outgoing list, clears the sent set and points the log at a file beside the list.
' Send Mail skips addresses already in the sent set, so running it again retries only the ones
' that failed. All handlers share the one log writer, which is closed when another list is opened
' or the form closes.
Imports System.IO

Public Class Form1

    Private m_MailTextTemplate As String
    Private m_MailHtmlTemplate As String
    Private m_Subject As String
    Private m_OutputLog As StreamWriter
    ''' <summary>
    ''' Addresses sent since the last list was opened, matched by exact, case-sensitive string
    ''' equality.
    ''' </summary>
    Private m_Sent As ArrayList

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub mnuOpenTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenTemplate.Click
        ' Browsing starts in the parent of the executable's folder, so an executable in app\bin
        ' opens in app.
        OpenMailTemplate.InitialDirectory = Path.GetFullPath(Path.GetDirectoryName(Application.ExecutablePath) + "\..")
        Dim dlgres As DialogResult = OpenMailTemplate.ShowDialog()

        If dlgres = Windows.Forms.DialogResult.OK Then
            Dim pathname As String = OpenMailTemplate.FileName
            Dim ext As String = Path.GetExtension(pathname).ToLower()
            ' Only the picked file's extension is checked, because its base name then selects
            ' every variant: picking letter.htm also loads letter.txt if it exists.
            If ext <> ".txt" AndAlso ext <> ".htm" AndAlso ext <> ".html" Then
                MsgBox("Invalid extension")
                Return
            End If
            m_MailTextTemplate = ""
            m_MailHtmlTemplate = ""
            pathname = Path.Combine(Path.GetDirectoryName(pathname), Path.GetFileNameWithoutExtension(pathname))
            If File.Exists(pathname + ".txt") Then
                Dim mailreader As New StreamReader(pathname + ".txt")
                m_MailTextTemplate = mailreader.ReadToEnd()
                mailreader.Close()
            End If
            If File.Exists(pathname + ".htm") Then
                Dim mailreader As New StreamReader(pathname + ".htm")
                m_MailHtmlTemplate = mailreader.ReadToEnd()
                mailreader.Close()
            End If
            ' The .html file is read only when the .htm file was missing or empty.
            If m_MailHtmlTemplate = "" AndAlso File.Exists(pathname + ".html") Then
                Dim mailreader As New StreamReader(pathname + ".html")
                m_MailHtmlTemplate = mailreader.ReadToEnd()
                mailreader.Close()
            End If
            ' This box is display only, because sending reads the template fields and not this
            ' text.
            If m_MailTextTemplate <> "" Then
                txtTemplate.Text = m_MailTextTemplate
            Else
                txtTemplate.Text = m_MailHtmlTemplate
            End If
        End If
    End Sub

    Private Sub cmdMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMail.Click
        If Trim(txtsmtpserver.Text) = "" Then
            MsgBox("Please enter the name or IP address of your SMTP Server used to send the email.")
            Return
        End If
        If Trim(txtSubject.Text) = "" Then
            MsgBox("Please enter a subject.")
            Return
        End If
        If Trim(txtFrom.Text) = "" Then
            MsgBox("Please enter a sender 'From' address.")
            Return
        End If
        ' At least one template must be non-empty.
        If m_MailTextTemplate = "" AndAlso m_MailHtmlTemplate = "" Then
            MsgBox("Please open a message file.")
            Return
        End If
        System.Web.Mail.SmtpMail.SmtpServer = txtsmtpserver.Text.Trim()
        cmdMail.Enabled = False
        Dim service As New OneTimeDownload.FreeEbookExample11.CreateNewLink()
        If m_OutputLog Is Nothing Then
            ' If no list was opened, the log goes beside the executable; True makes the writer
            ' append.
            m_OutputLog = New StreamWriter(Application.ExecutablePath + ".log", True)
        End If
        If m_Sent Is Nothing Then
            m_Sent = New ArrayList()
        End If
        Dim total As Integer = 0
        Dim failed As String = ""
        Dim failure As Exception = Nothing
        ' One message is reused, and only To and Body change for each recipient.
        Dim message As New System.Web.Mail.MailMessage()
        message.From = txtFrom.Text.Trim
        message.Subject = txtSubject.Text
        ' When both templates exist, HTML wins.
        If m_MailHtmlTemplate <> "" Then
            message.BodyFormat = System.Web.Mail.MailFormat.Html
        Else
            message.BodyFormat = System.Web.Mail.MailFormat.Text
        End If
        ' The loop walks a copy of the list items.
        For Each email As String In New ArrayList(lstOutgoing.Items)
            If Not m_Sent.Contains(email) Then
                Try
                    ' A link is requested for every unsent address, even one whose send then
                    ' fails.
                    Dim link As String = service.GetBookLink("Order your ebook")
                    message.To = email
                    If m_MailHtmlTemplate <> "" Then
                        ' The link replaces {0}. Any other brace in the template must be doubled,
                        ' or Format throws and the address counts as failed.
                        message.Body = String.Format(m_MailHtmlTemplate, link)
                    Else
                        message.Body = String.Format(m_MailTextTemplate, link)
                    End If
                    System.Web.Mail.SmtpMail.Send(message)
                    ' The address is logged and flushed only after Send returns, so the log holds
                    ' successes only.
                    m_OutputLog.WriteLine(email)
                    m_OutputLog.Flush()
                    lblSent.Text = email
                    m_Sent.Add(email)
                    total = total + 1
                    ' DoEvents lets the label repaint; the button was disabled at the start so a
                    ' click cannot start a second run.
                    Application.DoEvents()
                Catch ex As Exception
                    ' The address stays unsent, so the next Send Mail tries it again.
                    failed += vbCrLf + email
                    failure = ex
                End Try
            End If
        Next
        cmdMail.Enabled = True
        lblSent.Text += ": total sent " + total.ToString
        If failed <> "" Then
            ' Only the last exception's message is shown, whatever the number of failures.
            MsgBox("Not sent:" + failed + vbCrLf + vbCrLf + failure.Message)
        End If
    End Sub

    Private Sub mnuOpenList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenList.Click
        OpenMailList.InitialDirectory = Path.GetFullPath(Path.GetDirectoryName(Application.ExecutablePath) + "\..")
        Dim dlgres As DialogResult = OpenMailList.ShowDialog()
        ' The list and the sent set are cleared even when the dialog is cancelled, and the log
        ' stays on its old file.
        lstOutgoing.Items.Clear()
        m_Sent = New ArrayList()
        If dlgres = Windows.Forms.DialogResult.OK Then
            Dim reader As New StreamReader(OpenMailList.FileName)
            Dim line As String
            Do
                ' Blank lines are skipped; reading stops at the end of the file.
                line = reader.ReadLine()
                ' Trim of the final Nothing line gives "", so nothing is added at the end; lines
                ' that are duplicates once trimmed are dropped.
                If Trim(line) <> "" AndAlso Not lstOutgoing.Items.Contains(Trim(line)) Then
                    lstOutgoing.Items.Add(Trim(line))
                End If
            Loop Until line Is Nothing
            reader.Close()
            If Not m_OutputLog Is Nothing Then
                m_OutputLog.Close()
            End If
            ' The log is appended beside the list, so list.txt logs to list.txt.log.
            m_OutputLog = New StreamWriter(OpenMailList.FileName + ".log", True)
        End If
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not m_OutputLog Is Nothing Then
            m_OutputLog.Close()
        End If
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ' Manual entries are added untrimmed, unlike lines read from a file, so entries that
        ' differ only in spaces are both kept.
        If Not lstOutgoing.Items.Contains(txtemail.Text) Then
            lstOutgoing.Items.Add(txtemail.Text)
        End If
    End Sub
End Class
