using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using Kentico.CMS.CMSOutputFilter;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for Global.
	/// </summary>
	public partial class Global : System.Web.HttpApplication
	{
	
		public Global()
		{
			InitializeComponent();
		}
		
		#region Component Designer generated code
		
		//Required by the Component Designer
		private System.ComponentModel.IContainer components = null;
				
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.components = new System.ComponentModel.Container();
		}
		#endregion
		
		public void Application_Start(Object sender, EventArgs e)
		{
		
		}
	
		public void Session_Start(Object sender, EventArgs e)
		{
		
		}

		/// <summary>
		/// The content type is checked at the start of the request, before page code runs. It still
		/// holds the response default, text/html, unless an earlier module changed it.
		/// </summary>
		public void Application_BeginRequest(Object sender, EventArgs e)
		{
			if (Response.ContentType.ToLower() == "text/html")
			{
                // The new filter wraps the existing Response.Filter, so output passes through both
                // rather than replacing the earlier filter.
                Response.Filter = new OutputFilter(Response.Filter);
			}
		}

		
		public void Application_AuthenticateRequest(Object sender, EventArgs e)
		{ 
		}

		public void Application_Error(Object sender, EventArgs e)
		{ 
		
		}
		
		public void Session_End(Object sender, EventArgs e)
		{
		
		}

		public void Application_End(Object sender, EventArgs e)
		{
		
		}
	}
}
