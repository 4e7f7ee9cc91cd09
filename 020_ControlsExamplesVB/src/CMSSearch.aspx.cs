/*
 * Holds a search dialog and a search results control and sets nothing on load.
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
	/// Summary description for Search.
	/// </summary>
	public partial class CMSSearch : System.Web.UI.Page
	{
		/// <summary>
		/// Assigned by ASP.NET from markup controls with the same IDs; this class reads neither of
		/// them.
		/// </summary>
		protected Kentico.CMS.CMSControls.CMSSearchDialog CMSSearchDialog1;
		protected Kentico.CMS.CMSControls.CMSSearchResults CMSSearchResults1;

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
