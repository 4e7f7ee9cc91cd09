/*
 * Shows the current user's name in a label beside a sign-out button control on every load.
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
	/// Summary description for SignOutButton.
	/// </summary>
	public partial class SignOutButton : System.Web.UI.Page
	{
		/// <summary>
		/// Filled from the markup control with this ID; this class sets none of its properties.
		/// </summary>
		protected Kentico.CMS.CMSControls.SignOutButton SignOutButton1;
		protected Label lblUserName;

		private void Page_Load(object sender, EventArgs e)
		{
			// Runs on each request, postbacks included, so the name is set again every time.
			lblUserName.Text = User.Identity.Name;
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
