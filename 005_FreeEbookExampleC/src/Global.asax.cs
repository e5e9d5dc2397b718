/*
 * Reads the connection string, base URL and provider name from appSettings when the application
 * starts. It stores them in application state under the keys that the pages and the web service
 * read back. It then builds a LinkManager with these values and calls VerifyDB once; the other
 * event handlers are empty.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Configuration;
using Ralnorix.OneTimeDownload;


namespace FreeEbookExample_C
{
	/// <summary>
	/// Summary description for Global.
	/// </summary>
	public class Global : System.Web.HttpApplication
	{

		public Global()
		{
			InitializeComponent();
		}	
		
		private void InitializeComponent()
		{
		}

		protected void Application_Start(Object sender, EventArgs e)
		{
			string connectionString;
			// This default is kept when connectiontype is missing or is not "oledb", "sql" or
			// "odbc"; for example "mysql" still yields SqlClient.
			DatabaseProvider pt = DatabaseProvider.SqlClient;
			connectionString = ConfigurationSettings.AppSettings["connectionstring"];
			Application.Add("ConnectionString", connectionString);

		    string OTDBaseUrl = ConfigurationSettings.AppSettings["otdbaseurl"];
		    Application.Add("OtdBaseUrl",OTDBaseUrl);

			string connectionType = ConfigurationSettings.AppSettings["connectiontype"];

			switch (connectionType)
			{
				case "oledb":
					pt = DatabaseProvider.OleDb;
					break;
				case "sql":
					pt = DatabaseProvider.SqlClient;
					break;
				case "odbc":
					pt = DatabaseProvider.ODBC;
					break;
			}
			// The provider is stored boxed, and consumers cast it back to DatabaseProvider.
			Application.Add("ConnectionType",pt);
			LinkManager otdmanager = new LinkManager(connectionString, pt);
			otdmanager.VerifyDB();
		}
 
		
		protected void Session_Start(Object sender, EventArgs e)
		{

		}

		protected void Application_BeginRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_EndRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_AuthenticateRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_Error(Object sender, EventArgs e)
		{

		}

		protected void Session_End(Object sender, EventArgs e)
		{

		}

		protected void Application_End(Object sender, EventArgs e)
		{

		}

	}
}
