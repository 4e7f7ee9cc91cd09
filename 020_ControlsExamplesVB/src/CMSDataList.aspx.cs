/*
 * Only reads the CMSFilesFolder app setting into a field on each load; the data list control gets
 * no settings from this code.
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
	/// Summary description for CMSDataList.
	/// </summary>
	public partial class CMSDataList : System.Web.UI.Page
	{
		/// <summary>
		/// Null if the setting is missing; protected so the derived markup page can read it.
		/// </summary>
		protected String files;
		protected Kentico.CMS.CMSControls.CMSDataList CMSDataList1;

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
