/*
 * Declares five list menu controls for the page and sets none of their properties in code; the
 * load handler is empty.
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
	/// Summary description for ListMenu.
	/// </summary>
	public class CMSListMenu : System.Web.UI.Page
	{
		/// <summary>
		/// ASP.NET assigns each field from the markup control whose ID matches its name; renaming
		/// one without its ID leaves the field null.
		/// </summary>
		protected Kentico.CMS.CMSControls.CMSListMenu Horizontal;
		protected Kentico.CMS.CMSControls.CMSListMenu Vertical;
		protected Kentico.CMS.CMSControls.CMSListMenu DropDown;
		protected Kentico.CMS.CMSControls.CMSListMenu Horizontal2;
		protected Kentico.CMS.CMSControls.CMSListMenu Horizontal1;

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
