/*
 * Backs a second tools tree page whose Page_Load does nothing, so Tree1 and the root literal get
 * only what the markup gives them.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class ToolsTree1 : System.Web.UI.Page
	{
    #region "Controls"

    protected System.Web.UI.WebControls.Literal ltlRootNode;
    protected Kentico.CMS.CMSControls.Tree Tree1;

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
    /// Left empty; no permission check or caption is applied here.
    /// </summary>
    private void Page_Load(object sender, System.EventArgs e)
    {  
     
    }
	}
}
