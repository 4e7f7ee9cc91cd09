/*
 * Backs a second tools menu page whose Page_Load does nothing, so Menu1 gets only what the page
 * markup gives it.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class ToolsMenu1 : System.Web.UI.Page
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
    /// Left empty; nothing is set on the controls per request.
    /// </summary>
    private void Page_Load(object sender, System.EventArgs e)
    {      
    }
	}
}
