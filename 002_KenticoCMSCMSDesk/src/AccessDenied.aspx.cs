/*
 * Shows an access-denied notice. Page_Load fills the heading, info and caption labels with
 * localized text from ResMan, and echoes the resource and permission named in the query string.
 * OnInit calls InitializeComponent, which hooks Page_Load to the Load event, so the labels are
 * filled on every request.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Access denied page.
	/// </summary>
	public class AccessDenied : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblResource;
		protected System.Web.UI.WebControls.Label lblResourceValue;
		protected System.Web.UI.WebControls.Label lblPermission;
		protected System.Web.UI.WebControls.Label lblPermissionValue;

		#region "Web form designer generated code"

		#pragma warning disable 169

		//This call is required by the ASP.NET Web Form Designer.
		private object designerPlaceholderDeclaration;		
		
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}

		override protected void OnInit(EventArgs e)
		{
			// Attaches the Load handler during Init, so it is in place before the Load phase
			// fires.
			InitializeComponent();
			base.OnInit(e);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			//This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
		}

		#endregion

		#region "Page events"
		
		private void Page_Load(object sender, System.EventArgs e)
		{
			this.lblHeader.Text = ResMan.GetString("AccessDenied.Header");
			this.lblInfo.Text = ResMan.GetString("AccessDenied.Info");
			this.lblResource.Text = ResMan.GetString("AccessDenied.Resource");
			// The raw query value is HTML-encoded before it reaches the label, so "a<b" becomes
			// "a&lt;b" and is displayed as text; a missing parameter leaves the label empty.
			this.lblResourceValue.Text = HttpUtility.HtmlEncode(Convert.ToString(Request.QueryString["resource"]));
			this.lblPermission.Text = ResMan.GetString("AccessDenied.Permission");
			this.lblPermissionValue.Text = HttpUtility.HtmlEncode(Convert.ToString(Request.QueryString["permission"]));
		}
		
		#endregion
	}
}
