/*
 * Only copies the CMSFilesFolder app setting into a field on each load; the query data list gets
 * no settings in code.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Configuration;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for QueryDataList.
	/// </summary>
	public partial class QueryDataList : System.Web.UI.Page
	{
		/// <summary>
		/// Null when the setting is absent; protected so the derived markup page can read it.
		/// </summary>
		protected string files;
		protected Kentico.CMS.CMSControls.QueryDataList QueryDataList1;

		private void Page_Load(object sender, EventArgs e)
		{
			files = ConfigurationSettings.AppSettings["CMSFilesFolder"];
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
