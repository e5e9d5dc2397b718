/*
 * Web service that builds one parent link pointing at BookChoice.aspx plus seven child links to
 * PDF files in the site's books folder, then returns a link for the parent. All links share the
 * validity settings in the constants. The string returned by the first CreateLink call is passed
 * as the parent of each child, and then to GetALink with the configured base URL. Connection
 * details come from application state set in Global.Application_Start.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Services;
using Ralnorix.OneTimeDownload;

namespace FreeEbookExample_C
{
  [WebService(Namespace="http://OneTimeDownload.example/")]
	public class CreateNewLink : System.Web.Services.WebService
	{
		/// <summary>
		/// Passed to DateTime.Now.AddDays, so a link created now expires 30 days later; each call
		/// reads the clock again, so the links' times can differ slightly.
		/// </summary>
		private const int M_DAYSVALID = 30;
		private const int M_HOURSLINKACTIVE = 24;
		private const int M_MAXIPS = 2;
		/// <summary>
		/// Every child link made in GetBookLink gets this same set number.
		/// </summary>
		private const int M_LINKSETNUMBER = 1;
		private System.ComponentModel.IContainer components = null;

		public CreateNewLink()
		{
			InitializeComponent();
			
		}

		#region Component Designer generated code
		
		//Required by the Web Services Designer 
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		override	protected void Dispose( bool disposing )
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);		
		}

		// this web method sets up the links and creates a parent link with child links
		[ WebMethod ]
		public string GetBookLink(string Description)
		{
			string connectionString = Application["ConnectionString"].ToString();
			string OtdBaseUrl = Application["OtdBaseUrl"].ToString();
			DatabaseProvider pt = (DatabaseProvider)Application["ConnectionType"];
			LinkManager otdmanager = new LinkManager(connectionString, pt);
			// MapPath resolves "books" relative to the requested service's folder, and each child
			// appends a backslash and a file name to it.
			string booksPath = Server.MapPath("books");
			string parentLink = otdmanager.CreateLink("BookChoice.aspx", "Choose your free TechEd eBook",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS);

			otdmanager.CreateLink(booksPath + "\\VBorCSharp.pdf", "Visual Basic or C#: Which to Choose",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\RegEx.pdf", "Regular Expressions with .NET",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\Obfuscating.pdf", "Obfuscating .NET: Protecting your code from prying eyes",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\TracingAndLogging.pdf", "Tracing and Logging with .NET",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\ExploringVol1.pdf", "Exploring .NET Volume 1",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\HijackingSecurity.pdf", "Hijacking .NET Volume 1: Role based security",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);
			otdmanager.CreateLink(booksPath + "\\NTSecurityVB6.pdf", "Introduction to NT/2000 Security with VB6",
				DateTime.Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, parentLink, M_LINKSETNUMBER);


			// Description is used only here, not in any CreateLink call.
			return otdmanager.GetALink(parentLink, Description, OtdBaseUrl+"/Bookchoice.aspx");
		}
	}
}
