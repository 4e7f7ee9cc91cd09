/*
 * Backs the tools menu page: each request sets the menu's pointer cursor, vertical layout and
 * ContentMenu CSS class.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class ToolsMenu : System.Web.UI.Page
	{
		#region "Controls"
		
		protected Kentico.CMS.skmMenuControl.Menu Menu1;		
		protected System.Web.UI.WebControls.Literal ltlDeleteScript;
		
		#endregion

		#region "Web form designer generated code "

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
    object designerPlaceholderDeclaration;
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }
		#endregion
		
		/// <summary>
		/// Only look and layout are set here; the menu items are not added in this code.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{			
      this.Menu1.Cursor = Kentico.CMS.skmMenuControl.MouseCursor.Pointer;
      this.Menu1.Layout = Kentico.CMS.skmMenuControl.MenuLayout.Vertical;
      this.Menu1.CssClass = "ContentMenu";
		}
	}
}
