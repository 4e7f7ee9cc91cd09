/*
 * Backs the page shown when no tool is selected; Page_Load loads the localized Tools.NoTool
 * message into a field for the markup.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class notool : System.Web.UI.Page
	{
    #region "Controls"

    /// <summary>
    /// Empty until Page_Load fills it with the localized Tools.NoTool text.
    /// </summary>
    protected String choose = "";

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

    private void Page_Load(object sender, System.EventArgs e)
    {
        // gets messages from resource file  
        this.choose = ResMan.GetString("Tools.NoTool");
    }
	}
}
