/*
 * Backs the tools tree page: after a CMS.Tools Read permission check it localizes the root node
 * caption and the tree's loading text.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace Kentico.CMS.CMSDesk
{
	public class ToolsTree : System.Web.UI.Page
	{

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

    #region "Controls"

    protected System.Web.UI.WebControls.Literal ltlRootNode;
    protected Kentico.CMS.CMSControls.Tree Tree1;
    protected System.Web.UI.WebControls.Literal ltlLoadingText;

    #endregion

    /// <summary>
    /// Users without CMS.Tools Read are redirected before any caption is set.
    /// </summary>
    private void Page_Load(object sender, System.EventArgs e)
    {
        // Check permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Tools", "Read"))
        {
            Functions.RedirectToAccessDenied("CMS.Tools", "Read");
            return;
        }

        this.ltlRootNode.Text = ResMan.GetString("ToolsTree.Root");

        // setting tree properties
        this.Tree1.TextWhenLoading = ResMan.GetString("ToolsTree.Loading");

    }
}
}
