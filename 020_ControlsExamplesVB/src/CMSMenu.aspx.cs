/*
 * Sets the menu control to vertical layout and marks the /products path as highlighted when the
 * page loads.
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
	/// Summary description for Menu.
	/// </summary>
	public partial class CMSMenu : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.CMSMenu CMSMenu1;
		/// <summary>
		/// Neither drop-down list is used in this code.
		/// </summary>
		protected DropDownList DropDownList1;
		protected DropDownList Dropdownlist2;

		private void Page_Load(object sender, EventArgs e)
		{
			// Layout is set on the inner MenuControl, not on CMSMenu1 itself.
			CMSMenu1.MenuControl.Layout = Kentico.CMS.skmMenuControl.MenuLayout.Vertical;
			CMSMenu1.HighlightedNodePath = "/products";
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
