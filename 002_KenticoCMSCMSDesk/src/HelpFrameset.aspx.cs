/*
 * Code-behind for the help frameset page: it only wires Page_Load to the Load event, and that
 * handler is empty, so the page renders from its markup alone.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class HelpFrameset : System.Web.UI.Page
	{
		#region "Web Form Designer generated code "
		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			Load += new System.EventHandler(Page_Load);

		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			//Required by the Web Form Designer
			InitializeComponent();
		}

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
            
		}

	}

}
