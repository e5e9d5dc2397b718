/*
 * Lists the child download links for the parent link ID in the request, or sends the visitor to
 * LinkInvalidChoice.aspx with a status. Page_Load reads the ID and asks LinkManager for the child
 * links, checked against the caller's IP address. It uses the row count to choose which heading
 * label to hide, then adds one hyperlink per row to Panel1. Every failure path goes through
 * ErrorTransfer, which leaves the status in session state for the error page.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Ralnorix.OneTimeDownload;

namespace FreeEbookExample_C
{
	/// <summary>
	/// Summary description for BookChoice.
	/// </summary>
	public class BookChoice : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Panel Panel1;
		protected System.Web.UI.WebControls.Label lblChosen;
		protected System.Web.UI.WebControls.Label lblChoose;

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
			Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache);
			
			string linkId;
			try
			{
				// When LinkID is absent the indexer yields null and ToString throws, so a missing
				// ID is reported as Invalid.
				linkId = Request["LinkID"].ToString();
			}
			catch (System.Exception)
			{
				ErrorTransfer(LinkStatus.Invalid);
				return;
			}
			string connectionString = Application["ConnectionString"].ToString();
			DatabaseProvider pt = (DatabaseProvider)Application["ConnectionType"];
			LinkStatus ls = LinkStatus.Valid;
			
			DataSet ds = null;
			LinkManager otdmanager = null;
			try
			{
				otdmanager = new LinkManager(connectionString, pt);
				// The status comes back through ls by reference; if the call throws instead, the
				// status becomes Exception.
				ds = otdmanager.GetChildLinks(linkId, Request.UserHostAddress, ref ls);
			}
			catch (System.Exception)
			{
				ls= LinkStatus.Exception;
			}
			if(ls != LinkStatus.Valid)
			{
				ErrorTransfer(ls);
				return;
			}

			// Three rows hide lblChosen and leave lblChoose; one row does the reverse; zero rows
			// go to the error page as Expired.
			switch (ds.Tables[0].Rows.Count)
			{
				case 0:
					ErrorTransfer(LinkStatus.Expired);
					break;
				case 1:
					lblChoose.Visible = false;
					break;
				default:
					lblChosen.Visible = false;
					break;
			}

			foreach( DataRow dr in ds.Tables[0].Rows)
			{
				System.Web.UI.WebControls.HyperLink hyperLink = otdmanager.GetHyperLink(
					dr["LinkID"].ToString(),
					dr["Description"].ToString(), null);

				Panel1.Controls.Add(new LiteralControl("<p>"));
				Panel1.Controls.Add(hyperLink);
				Panel1.Controls.Add(new LiteralControl("</p>"));
			}
		}
		private void ErrorTransfer(LinkStatus ls)
		{
			Session["OTDLinkStatus"] = ls;
			Server.Transfer("LinkInvalidChoice.aspx", false);
		}
	}
}
