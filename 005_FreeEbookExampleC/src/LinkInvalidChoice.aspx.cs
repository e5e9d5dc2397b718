/*
 * Error page reached by Server.Transfer from the other pages. It reads the LinkStatus they left in
 * session under "OTDLinkStatus" and makes the matching label visible.
 */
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
	/// Summary description for LinkInvalidChoice.
	/// </summary>
	public class LinkInvalidChoice : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblServerError;
		protected System.Web.UI.WebControls.Label lblIP;
		protected System.Web.UI.WebControls.Label lblExcluded;
		protected System.Web.UI.WebControls.Label lblExpired;
		protected System.Web.UI.WebControls.Label lblLinkInvalid;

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
			// No caching, since the message shown depends on session state rather than on the URL.
			Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache);
			LinkStatus ls; 
            try
            {
                // With no stored status the session yields null, and unboxing null to the enum
                // throws, so the page falls back to Invalid.
                ls = (LinkStatus)Session["OTDLinkStatus"];
            }
            catch(Exception)
            {
                ls = LinkStatus.Invalid;

            }
            // Each listed status shows one label, and Valid shares lblLinkInvalid with Invalid; a
            // status outside these cases changes no label.
            switch (ls)
            {
                case LinkStatus.Valid:
                    lblLinkInvalid.Visible = true;
                    break;
                case LinkStatus.Excluded:
                    lblExcluded.Visible = true;
                    break;
                case LinkStatus.Expired:
                    lblExpired.Visible = true;
                    break;
                case LinkStatus.Invalid:
                    lblLinkInvalid.Visible = true;
                    break;
                case LinkStatus.IpLimited:
                    lblIP.Visible = true;
                    break;
                case LinkStatus.Exception:
                    lblServerError.Visible = true;
                    break;
            }
		}
	}
}
