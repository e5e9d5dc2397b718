Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the mailers' and the readme viewer's forms through their controls, by name. Both
''' mailers name their controls and template fields alike, so one check serves each.
''' </summary>
Public Module FormDriver

    Public Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Public Function RepositoryRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "OneTimeDownload.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Public Sub AddAddress(ByVal form As Form, ByVal address As String)
        Find(Of TextBox)(form, "txtemail").Text = address
        Find(Of Button)(form, "cmdAdd").PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the action while closing each message box that it shows, and counts them.
    ''' </summary>
    Public Function MessageBoxesShownBy(ByVal action As Action) As Integer
        Dim shown As Integer = 0
        Dim closer As New Timer()
        closer.Interval = 100
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms
                                        If open.Modal Then
                                            open.Close()
                                            shown += 1
                                            Exit For
                                        End If
                                    Next
                                End Sub
        closer.Start()
        action()
        closer.Stop()
        Return shown
    End Function

    Public Sub FillSendFields(ByVal form As Form)
        form.Show()
        Find(Of TextBox)(form, "txtsmtpserver").Text = "127.0.0.1"
        Find(Of TextBox)(form, "txtSubject").Text = "Your free eBook"
        Find(Of TextBox)(form, "txtFrom").Text = "books@example.com"
    End Sub

    ''' <summary>
    ''' Leaves the template fields as Open Message File does for a .txt file alone.
    ''' </summary>
    Public Sub LoadTextTemplate(ByVal form As Form, ByVal template As String)
        form.GetType().GetField("m_MailTextTemplate", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, template)
        form.GetType().GetField("m_MailHtmlTemplate", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, "")
    End Sub

    Public Sub AssertAddAddsATypedAddressOnce(ByVal form As Form)
        form.Show()
        AddAddress(form, "a@example.com")
        AddAddress(form, "a@example.com")
        Dim items As ListBox.ObjectCollection = Find(Of ListBox)(form, "lstOutgoing").Items
        Assert.Equal(1, items.Count)
        Assert.Equal("a@example.com", items(0))
        form.Close()
    End Sub

    ''' <summary>
    ''' Fills the fields, loads a text template as Open Message File leaves it, and sends twice:
    ''' the second Send Mail mails only the address added since the first.
    ''' </summary>
    Public Sub AssertSendMailMailsEachNewAddressItsLink(ByVal form As Form, ByVal serviceNamespace As String)
        Dim logFile As String = Application.ExecutablePath & ".log"
        File.Delete(logFile)
        Using services As New MailerServices()
            FillSendFields(form)
            LoadTextTemplate(form, "Download it here: {0}")
            AddAddress(form, "a@example.com")

            Find(Of Button)(form, "cmdMail").PerformClick()

            Assert.Equal("a@example.com: total sent 1", Find(Of Label)(form, "lblSent").Text)
            Assert.Equal("""" & serviceNamespace & "GetBookLink""", services.SoapActions(0))
            Assert.Equal(1, services.Mails.Count)
            Assert.Contains("Download it here: " & MailerServices.Link(1), services.Mails(0))

            AddAddress(form, "b@example.com")
            Find(Of Button)(form, "cmdMail").PerformClick()

            Assert.Equal("b@example.com: total sent 1", Find(Of Label)(form, "lblSent").Text)
            Assert.Equal(2, services.Mails.Count)
            Assert.Contains("b@example.com", services.Mails(1))
            Assert.Contains("Download it here: " & MailerServices.Link(2), services.Mails(1))
            form.Close()
        End Using
        Assert.Equal(New String() {"a@example.com", "b@example.com"}, File.ReadAllLines(logFile))
    End Sub

    ''' <summary>
    ''' Without a message file Send Mail asks for one. An address that fails is reported once the
    ''' others are sent and stays unsent, and an address added meanwhile waits for the next click.
    ''' </summary>
    Public Sub AssertSendMailGoesOnPastAFailureAndWantsAMessageFile(ByVal form As Form)
        Using services As New MailerServices()
            FillSendFields(form)
            AddAddress(form, "a@example.com")
            Assert.Equal(1, MessageBoxesShownBy(Sub() Find(Of Button)(form, "cmdMail").PerformClick()))
            Assert.Equal(0, services.SoapActions.Count)

            LoadTextTemplate(form, "Here: {0}")
            AddAddress(form, "not an address")
            AddAddress(form, "b@example.com")
            Dim label As Label = Find(Of Label)(form, "lblSent")
            AddHandler label.TextChanged, Sub() If label.Text = "a@example.com" Then AddAddress(form, "c@example.com")

            Assert.Equal(1, MessageBoxesShownBy(Sub() Find(Of Button)(form, "cmdMail").PerformClick()))
            Assert.Equal(2, services.Mails.Count)
            Assert.Contains("b@example.com", services.Mails(1))
            Assert.True(Find(Of Button)(form, "cmdMail").Enabled)

            Assert.Equal(1, MessageBoxesShownBy(Sub() Find(Of Button)(form, "cmdMail").PerformClick()))
            Assert.Equal(3, services.Mails.Count)
            Assert.Contains("c@example.com", services.Mails(2))
            form.Close()
        End Using
    End Sub

End Module
