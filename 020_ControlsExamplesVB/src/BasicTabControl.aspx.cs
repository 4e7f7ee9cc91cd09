using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for BasicTabControl.
	/// </summary>
	public class BasicTabControl : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.BasicTabControl BasicTabControl1;

		private void Page_Load(object sender, EventArgs e)
		{
			// One row per tab. Column 0 is the caption as HTML, hence &nbsp; padding. Column 1 is
			// a script snippet and column 2 a URL. Cells not set stay null.
			string[,] params_Renamed = new string[3,4];
			params_Renamed[0,0] = "&nbsp;Home&nbsp;";
			// The C# escape yields \' in the script, which keeps the apostrophe inside the
			// JavaScript string literal.
			params_Renamed[0,1] = "alert('It\\'s very simple!');";
			params_Renamed[0,2] = "Page1.htm";
			
			params_Renamed[1,0] = "&nbsp;Products&nbsp;";
			params_Renamed[1,2] = "Page2.htm";
			
			params_Renamed[2,0] = "&nbsp;Contact&nbsp;";
			params_Renamed[2,2] = "Page3.htm";
			
			BasicTabControl1.Tabs = params_Renamed;
			// 0 selects row 0 of the array, the Home tab.
			BasicTabControl1.SelectedTab = 0;
			BasicTabControl1.UrlTarget = "_blank";
		}

		#region Web Form Designer generated code
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
