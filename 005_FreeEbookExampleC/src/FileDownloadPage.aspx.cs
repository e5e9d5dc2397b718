using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Ralnorix.OneTimeDownload;

namespace FreeEbookExample_C
{
	/// <summary>
	/// Summary description for FileDownloadPage.
	/// </summary>
	public class FileDownloadPage : System.Web.UI.Page
	{
		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
			//Cache one page for 30 minutes, with parameter specified.
			Response.Cache.SetCacheability (System.Web.HttpCacheability.Private);
			Response.Cache.SetExpires(DateTime.Now.AddMinutes(30));
			Response.Cache.VaryByParams["LinkID"] = true;

			string linkId;
			try
			{
				linkId = Request["LinkID"].ToString();
			}
			catch (System.Exception)
			{
				ErrorTransfer(LinkStatus.Invalid);
				return;
			}
			string connectionString = Application["ConnectionString"].ToString();
			DatabaseProvider pt = (DatabaseProvider)Application["ConnectionType"];
			try
			{
				LinkManager otdmanager = new LinkManager(connectionString, pt);
	
				LinkStatus ls = LinkStatus.Valid;
				string filePath = otdmanager.GetFilePath(linkId, Request.UserHostAddress, ref ls);

				if (ls != LinkStatus.Valid)
				{
					ErrorTransfer(ls);
				}

				otdmanager.SendTheFile(filePath, Response);
			}
			catch (System.Threading.ThreadAbortException)
			{}
			catch (System.Exception)
			{
				ErrorTransfer(LinkStatus.Exception);
			}
		}
		private void ErrorTransfer(LinkStatus ls)
		{
			Session["OTDLinkStatus"] = ls;
			Server.Transfer("LinkInvalidChoice.aspx", false);
		}

	}
}
