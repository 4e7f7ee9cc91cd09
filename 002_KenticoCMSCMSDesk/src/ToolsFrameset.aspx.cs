/*
 * Backs the tools frameset page; its code only attaches an empty Page_Load, so what it shows comes
 * from the page markup.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class ToolsFrameset : System.Web.UI.Page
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

    /// <summary>
    /// Attaches Page_Load before the base class raises Init; the handler does nothing.
    /// </summary>
    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }
		#endregion
    
    #region "Own event handlers"
    private void Page_Load(object sender, System.EventArgs e)
    {
     
    }
    #endregion
	}
}
