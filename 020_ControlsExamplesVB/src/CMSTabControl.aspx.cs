/*
 * Declares two tab controls and leaves Page_Load empty, so no tab setting is made in code.
 */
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
	/// Summary description for CMSTabControl.
	/// </summary>
	public partial class CMSTabControl : System.Web.UI.Page
	{
		/// <summary>
		/// Both fields are filled from markup controls whose IDs match the names, including the
		/// lowercase c in CMSTabcontrol2.
		/// </summary>
		protected Kentico.CMS.CMSControls.CMSTabControl CMSTabControl1;
		protected Kentico.CMS.CMSControls.CMSTabControl CMSTabcontrol2;

		private void Page_Load(object sender, EventArgs e)
		{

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
