/*
 * Shows an edition error notice. Page_Load fills the heading, info and feature caption labels with
 * localized text from ResMan, and echoes the feature named in the query string. OnInit runs
 * InitializeComponent to hook Page_Load to Load.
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
	/// Edition error page.
	/// </summary>
	public class EditionError : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblFeature;
		protected System.Web.UI.WebControls.Label lblFeatureValue;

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
			// The Load handler is attached here during Init, so it is in place when the Load phase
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
            lblHeader.Text = ResMan.GetString("EditionError.Header");
            lblInfo.Text = ResMan.GetString("EditionError.Info");
            lblFeature.Text = ResMan.GetString("EditionError.Feature");
			// HTML-encoding makes a value such as "<i>" appear as literal text; with no "feature"
			// parameter the label stays empty.
			lblFeatureValue.Text = HttpUtility.HtmlEncode(Convert.ToString(Request.QueryString["feature"]));
		}
		
		#endregion
	}
}
