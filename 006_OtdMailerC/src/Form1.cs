/*
 * Sends one email per listed recipient, each carrying its own link fetched from a web service and
 * placed into a message template at its {0} placeholder. The user loads a message file, which
 * reads sibling .txt and .htm/.html files into two template fields, and fills the recipient list
 * from a text file or the Add button. Send Mail checks the inputs, then for each address not yet
 * sent asks CreateNewLink for a link, formats the body, sends it over SMTP, and appends the
 * address to a log. The list of sent addresses and the open log writer are shared by the handlers:
 * opening a list resets the first and replaces the second, and closing the form closes the log.
 */
namespace OtdMailer_C {
    using System.Windows.Forms;
    using System.IO;

    using System.Collections;
    using OtdMailer_C.OneTimeDownload.FreeEbookExample11_C;

    using System.ComponentModel;

    using System.Drawing;
    using System;


    public class Form1 : System.Windows.Forms.Form
    {
        #region " Windows Form Designer generated code "

        public Form1()
            : base()
        {
            InitializeComponent();
        }

        //Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if ((components != null))
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        //Required by the Windows Form Designer
        private System.ComponentModel.Container components = null;

        internal System.Windows.Forms.OpenFileDialog OpenMailList;
        internal System.Windows.Forms.OpenFileDialog OpenMailTemplate;
        internal System.Windows.Forms.MainMenu MainMenu1;
        internal System.Windows.Forms.MenuItem mnuFile;
        internal System.Windows.Forms.MenuItem mnuOpenList;
        internal System.Windows.Forms.MenuItem mnuOpenTemplate;
        internal System.Windows.Forms.Label Label3;
        internal System.Windows.Forms.GroupBox grpRecipients;
        internal System.Windows.Forms.Button cmdAdd;
        internal System.Windows.Forms.Label Label2;
        internal System.Windows.Forms.TextBox txtemail;
        internal System.Windows.Forms.ListBox lstOutgoing;
        internal System.Windows.Forms.GroupBox grpMessage;
        internal System.Windows.Forms.TextBox txtTemplate;
        internal System.Windows.Forms.Label lblSent;
        internal System.Windows.Forms.Button cmdMail;
        internal System.Windows.Forms.Label Label5;
        internal System.Windows.Forms.TextBox txtFrom;
        internal System.Windows.Forms.Label Label4;
        internal System.Windows.Forms.Label Label1;
        internal System.Windows.Forms.TextBox txtSubject;
        internal System.Windows.Forms.TextBox txtsmtpserver;
        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.

        private void InitializeComponent()
        {
            this.OpenMailList = new System.Windows.Forms.OpenFileDialog();
            this.OpenMailTemplate = new System.Windows.Forms.OpenFileDialog();
            this.MainMenu1 = new System.Windows.Forms.MainMenu();
            this.mnuFile = new System.Windows.Forms.MenuItem();
            this.mnuOpenList = new System.Windows.Forms.MenuItem();
            this.mnuOpenTemplate = new System.Windows.Forms.MenuItem();
            this.Label3 = new System.Windows.Forms.Label();
            this.grpRecipients = new System.Windows.Forms.GroupBox();
            this.cmdAdd = new System.Windows.Forms.Button();
            this.Label2 = new System.Windows.Forms.Label();
            this.txtemail = new System.Windows.Forms.TextBox();
            this.lstOutgoing = new System.Windows.Forms.ListBox();
            this.grpMessage = new System.Windows.Forms.GroupBox();
            this.Label5 = new System.Windows.Forms.Label();
            this.txtFrom = new System.Windows.Forms.TextBox();
            this.Label4 = new System.Windows.Forms.Label();
            this.Label1 = new System.Windows.Forms.Label();
            this.txtSubject = new System.Windows.Forms.TextBox();
            this.txtsmtpserver = new System.Windows.Forms.TextBox();
            this.txtTemplate = new System.Windows.Forms.TextBox();
            this.lblSent = new System.Windows.Forms.Label();
            this.cmdMail = new System.Windows.Forms.Button();
            this.grpRecipients.SuspendLayout();
            this.grpMessage.SuspendLayout();
            this.SuspendLayout();
            //
            //OpenMailList
            //
            this.OpenMailList.Filter = "Text files|*.txt";
            //
            //OpenMailTemplate
            //
            this.OpenMailTemplate.Filter = "Text files|*.txt|HTML files|*.htm;*.html";
            //
            //MainMenu1
            //
            this.MainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
				this.mnuFile
			});
            this.mnuFile.Index = 0;
            this.mnuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
				this.mnuOpenList,
				this.mnuOpenTemplate
			});
            this.mnuFile.Text = "File";
            this.mnuOpenList.Index = 0;
            this.mnuOpenList.Text = "Open Email List";
            this.mnuOpenList.Click += new System.EventHandler(this.mnuOpenList_Click);
            this.mnuOpenTemplate.Index = 1;
            this.mnuOpenTemplate.Text = "Open Message File";
            this.mnuOpenTemplate.Click += new System.EventHandler(this.mnuOpenTemplate_Click);
            //
            //Label3
            //
            this.Label3.Location = new System.Drawing.Point(8, 8);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(520, 40);
            this.Label3.TabIndex = 0;
            this.Label3.Text = "This sample application demonstrates how to create a Windows forms application th" +
    "at uses the FreeEbookExample web service to retrieve a list of unique links to s" +
    "end a mailing to a list of email addresses. The link will be inserted within a \"" +
    "{0}\" in the text message.";
            //
            //grpRecipients
            //
            this.grpRecipients.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.cmdAdd,
				this.Label2,
				this.txtemail,
				this.lstOutgoing
			});
            this.grpRecipients.Location = new System.Drawing.Point(280, 52);
            this.grpRecipients.Name = "grpRecipients";
            this.grpRecipients.Size = new System.Drawing.Size(252, 188);
            this.grpRecipients.TabIndex = 9;
            this.grpRecipients.TabStop = false;
            this.grpRecipients.Text = "Recipients";
            //
            //cmdAdd
            //
            this.cmdAdd.Location = new System.Drawing.Point(192, 20);
            this.cmdAdd.Name = "cmdAdd";
            this.cmdAdd.Size = new System.Drawing.Size(52, 28);
            this.cmdAdd.TabIndex = 12;
            this.cmdAdd.Text = "Add";
            this.cmdAdd.Click += new System.EventHandler(this.cmdAdd_Click);
            //
            //Label2
            //
            this.Label2.Location = new System.Drawing.Point(8, 24);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(36, 23);
            this.Label2.TabIndex = 10;
            this.Label2.Text = "Email:";
            this.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            //
            //txtemail
            //
            this.txtemail.Location = new System.Drawing.Point(44, 24);
            this.txtemail.Name = "txtemail";
            this.txtemail.Size = new System.Drawing.Size(140, 20);
            this.txtemail.TabIndex = 11;
            this.txtemail.Text = "";
            //
            //lstOutgoing
            //
            this.lstOutgoing.Location = new System.Drawing.Point(8, 56);
            this.lstOutgoing.Name = "lstOutgoing";
            this.lstOutgoing.Size = new System.Drawing.Size(236, 121);
            this.lstOutgoing.TabIndex = 13;
            //
            //grpMessage
            //
            this.grpMessage.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.Label5,
				this.txtFrom,
				this.Label4,
				this.Label1,
				this.txtSubject,
				this.txtsmtpserver,
				this.txtTemplate
			});
            this.grpMessage.Location = new System.Drawing.Point(8, 52);
            this.grpMessage.Name = "grpMessage";
            this.grpMessage.Size = new System.Drawing.Size(264, 188);
            this.grpMessage.TabIndex = 1;
            this.grpMessage.TabStop = false;
            this.grpMessage.Text = "Message";
            //
            //Label5
            //
            this.Label5.Location = new System.Drawing.Point(8, 44);
            this.Label5.Name = "Label5";
            this.Label5.Size = new System.Drawing.Size(32, 23);
            this.Label5.TabIndex = 4;
            this.Label5.Text = "From";
            this.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            //
            //txtFrom
            //
            this.txtFrom.Location = new System.Drawing.Point(40, 44);
            this.txtFrom.Name = "txtFrom";
            this.txtFrom.Size = new System.Drawing.Size(88, 20);
            this.txtFrom.TabIndex = 5;
            this.txtFrom.Text = "";
            //
            //Label4
            //
            this.Label4.Location = new System.Drawing.Point(8, 16);
            this.Label4.Name = "Label4";
            this.Label4.Size = new System.Drawing.Size(72, 23);
            this.Label4.TabIndex = 2;
            this.Label4.Text = "SMTP Server";
            this.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            //
            //Label1
            //
            this.Label1.Location = new System.Drawing.Point(132, 44);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(44, 23);
            this.Label1.TabIndex = 6;
            this.Label1.Text = "Subject";
            this.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            //
            //txtSubject
            //
            this.txtSubject.Location = new System.Drawing.Point(176, 44);
            this.txtSubject.Name = "txtSubject";
            this.txtSubject.Size = new System.Drawing.Size(80, 20);
            this.txtSubject.TabIndex = 7;
            this.txtSubject.Text = "";
            //
            //txtsmtpserver
            //
            this.txtsmtpserver.Location = new System.Drawing.Point(80, 16);
            this.txtsmtpserver.Name = "txtsmtpserver";
            this.txtsmtpserver.Size = new System.Drawing.Size(176, 20);
            this.txtsmtpserver.TabIndex = 3;
            this.txtsmtpserver.Text = "";
            //
            //txtTemplate
            //
            this.txtTemplate.Location = new System.Drawing.Point(8, 76);
            this.txtTemplate.Multiline = true;
            this.txtTemplate.Name = "txtTemplate";
            this.txtTemplate.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtTemplate.Size = new System.Drawing.Size(248, 104);
            this.txtTemplate.TabIndex = 8;
            this.txtTemplate.Text = "";
            //
            //lblSent
            //
            this.lblSent.Location = new System.Drawing.Point(12, 252);
            this.lblSent.Name = "lblSent";
            this.lblSent.Size = new System.Drawing.Size(432, 16);
            this.lblSent.TabIndex = 14;
            //
            //cmdMail
            //
            this.cmdMail.Location = new System.Drawing.Point(460, 248);
            this.cmdMail.Name = "cmdMail";
            this.cmdMail.Size = new System.Drawing.Size(72, 24);
            this.cmdMail.TabIndex = 15;
            this.cmdMail.Text = "Send Mail";
            this.cmdMail.Click += new System.EventHandler(this.cmdMail_Click);
            //
            //Form1
            //
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(536, 275);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.Label3,
				this.grpRecipients,
				this.grpMessage,
				this.lblSent,
				this.cmdMail
			});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Menu = this.MainMenu1;
            this.Name = "Form1";
            this.Text = "One Time Download Mailing Example";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.Form1_Closing);
            this.grpRecipients.ResumeLayout(false);
            this.grpMessage.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        /// <summary>
        /// Append-mode log of addresses whose Send returned without error. It is created lazily
        /// beside the executable, replaced beside the list file when a list is opened, and closed
        /// when the form closes.
        /// </summary>
        private System.IO.StreamWriter m_OutputLog = null;
        /// <summary>
        /// Addresses already sent since the list was last opened; later Send Mail clicks skip them.
        /// It is never loaded from the log file.
        /// </summary>
        private System.Collections.ArrayList m_Sent = null;

        [STAThread()]
        static void Main()
        {
            Application.Run(new Form1());
        }

        /// <summary>
        /// Both templates stay null until a message file is opened, then hold "" when their sibling
        /// file is absent, so the checks below test for both cases.
        /// </summary>
        private string m_MailTextTemplate;
        private string m_MailHtmlTemplate;
        private void mnuOpenTemplate_Click(object sender, System.EventArgs e)
        {
            // Starts two folders above the executable's folder, e.g. ...\src\bin\Debug\app.exe
            // gives ...\src.
            OpenMailTemplate.InitialDirectory = Path.GetFullPath(Path.GetDirectoryName(Application.ExecutablePath) + "\\..\\..");

            DialogResult result = OpenMailTemplate.ShowDialog();
            if (result == DialogResult.OK)
            {
                string pathName = OpenMailTemplate.FileName;
                string extension = Path.GetExtension(pathName).ToLower();
                // The dialog filter does not stop a typed file name, so the extension is checked
                // here.
                if (extension != ".txt" && extension != ".htm" && extension != ".html")
                {
                    MessageBox.Show("Invalid extension");
                    return;
                }
                m_MailTextTemplate = "";
                m_MailHtmlTemplate = "";

                // Removes the extension, so picking news.html loads news.txt and news.htm if they
                // exist. It falls back to news.html only when the .htm content is empty.
                pathName = Path.Combine(Path.GetDirectoryName(pathName), Path.GetFileNameWithoutExtension(pathName));
                if (File.Exists(pathName + ".txt"))
                {
                    StreamReader textReader = new StreamReader(pathName + ".txt");
                    m_MailTextTemplate = textReader.ReadToEnd();
                    textReader.Close();
                }
                if (File.Exists(pathName + ".htm"))
                {
                    StreamReader htmlReader = new StreamReader(pathName + ".htm");
                    m_MailHtmlTemplate = htmlReader.ReadToEnd();
                    htmlReader.Close();
                }
                if (m_MailHtmlTemplate == "" && File.Exists(pathName + ".html"))
                {
                    StreamReader htmlReader = new StreamReader(pathName + ".html");
                    m_MailHtmlTemplate = htmlReader.ReadToEnd();
                    htmlReader.Close();
                }
                // The box shows the text version when there is one. Sending reads the template
                // fields, not txtTemplate.Text.
                if (m_MailTextTemplate != "")
                {
                    txtTemplate.Text = m_MailTextTemplate;
                }
                else
                {
                    txtTemplate.Text = m_MailHtmlTemplate;
                }
            }
        }

        private void cmdMail_Click(object sender, System.EventArgs e)
        {
            int total = 0;

            if (txtsmtpserver.Text.Trim() == "")
            {
                MessageBox.Show("Please enter the name or IP address of your SMTP Server used to send the email.");
                return;
            }

            if (txtSubject.Text.Trim() == "")
            {
                MessageBox.Show("Please enter a subject.");
                return;
            }

            if (txtFrom.Text.Trim() == "")
            {
                MessageBox.Show("Please enter a sender 'From' address.");
                return;
            }

            // IsNullOrEmpty covers the null state before any message file has been opened.
            if (string.IsNullOrEmpty(m_MailTextTemplate) && string.IsNullOrEmpty(m_MailHtmlTemplate))
            {
                MessageBox.Show("Please open a message file.");
                return;
            }

            // SmtpServer is a static setting, so it applies to every Send below.
            System.Web.Mail.SmtpMail.SmtpServer = txtsmtpserver.Text.Trim();
            // Disabled because Application.DoEvents in the loop lets clicks through while sending.
            cmdMail.Enabled = false;

            CreateNewLink service = new CreateNewLink();

            if (m_OutputLog == null)
            {
                m_OutputLog = new StreamWriter(Application.ExecutablePath + ".log", true);
            }

            if (m_Sent == null)
            {
                m_Sent = new System.Collections.ArrayList();
            }

            string failed = "";
            Exception failure = null;
            // One message object is reused, and To and Body are overwritten for each recipient.
            System.Web.Mail.MailMessage message = new System.Web.Mail.MailMessage();

            message.From = txtFrom.Text.Trim();
            message.Subject = txtSubject.Text;
            // HTML wins when both templates loaded; the text template is used only when there is
            // no HTML one.
            if (m_MailHtmlTemplate != "")
            {
                message.BodyFormat = System.Web.Mail.MailFormat.Html;
            }
            else
            {
                message.BodyFormat = System.Web.Mail.MailFormat.Text;
            }

            // Iterates a copy of the list box items.
            foreach (string email in new ArrayList(lstOutgoing.Items))
            {
                if (!m_Sent.Contains(email))
                {
                    try
                    {
                        // Each recipient gets a fresh link. string.Format needs literal braces
                        // doubled as {{ }}. Any other brace in a template throws FormatException,
                        // which the catch records as a failed address.
                        string link = service.GetBookLink("Order your ebook");
                        message.To = email;
                        if (m_MailHtmlTemplate != "")
                        {
                            message.Body = string.Format(m_MailHtmlTemplate, link);
                        }
                        else
                        {
                            message.Body = string.Format(m_MailTextTemplate, link);
                        }

                        System.Web.Mail.SmtpMail.Send(message);
                        // Logged only after Send returns, and flushed at once so the line is on
                        // disk even if a later step fails.
                        m_OutputLog.WriteLine(email);
                        m_OutputLog.Flush();
                        lblSent.Text = email;
                        m_Sent.Add(email);

                        total = total + 1;
                        // Lets the label repaint with the latest address during a long loop.
                        Application.DoEvents();
                    }
                    catch (Exception ex)
                    {
                        // The address stays unsent, so the next Send Mail tries it again.
                        failed += "\r\n" + email;
                        // Only the last exception is kept and shown, even when several addresses
                        // fail.
                        failure = ex;
                    }
                 }

            }


            cmdMail.Enabled = true;

            // Counts only successes from this click, e.g. 3 new sends after 5 earlier ones gives
            // "total sent 3".
            lblSent.Text += ": total sent " + total.ToString();
            if (failed != "")
            {
                MessageBox.Show("Not sent:" + failed + "\r\n\r\n" + failure.Message);
            }

        }

        private void mnuOpenList_Click(object sender, System.EventArgs e)
        {
            OpenMailList.InitialDirectory = Path.GetFullPath(Path.GetDirectoryName(Application.ExecutablePath) + "\\..\\..");
            DialogResult result = OpenMailList.ShowDialog();
            // The list and the sent set are cleared even if the dialog is cancelled, while the
            // current log stays open.
            lstOutgoing.Items.Clear();

            m_Sent = new System.Collections.ArrayList();

            if (result == DialogResult.OK)
            {
                StreamReader reader = new StreamReader(OpenMailList.FileName);

                string line;

                do
                {
                    line = reader.ReadLine();
                    if (line != null)
                    {
                        line = line.Trim();
                        // Lines are trimmed, and blank lines or exact repeats are skipped.
                        if (line != "" && lstOutgoing.Items.Contains(line) == false)
                        {
                            lstOutgoing.Items.Add(line);
                        }
                    }
                } while (line != null);
                reader.Close();

                if (m_OutputLog != null)
                {
                    m_OutputLog.Close();
                }
                // Appends to <list file>.log, so earlier runs' entries remain.
                m_OutputLog = new StreamWriter(OpenMailList.FileName + ".log", true);
            }



        }

        private void Form1_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (m_OutputLog != null)
            {
                m_OutputLog.Close();
            }
        }

        private void cmdAdd_Click(object sender, System.EventArgs e)
        {
            // Adds the typed text untrimmed unless the list already holds that exact string; it
            // does not touch m_Sent.
            if (lstOutgoing.Items.Contains(txtemail.Text) == false)
            {
                lstOutgoing.Items.Add(txtemail.Text);
            }
        }
    }

}
