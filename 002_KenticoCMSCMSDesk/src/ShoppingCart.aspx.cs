/*
 * Signs the user in to the shopping cart administration by submitting a login form automatically.
 * Page_Load checks the CMS.ShoppingCart Manage permission and builds the admin login URL from the
 * CMSShoppingCartPath setting. It reads the admin user name and password from application settings
 * into protected fields the page markup can render, then emits a script that submits the form
 * named loginform.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class ShoppingCart : System.Web.UI.Page
	{
    #region "Controls"
    
    protected System.Web.UI.WebControls.Literal ltlscript;
    protected string adminurl;
    protected string adminuser;
    protected string adminpass;
    protected System.Web.UI.WebControls.Label lblInfo;
    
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

		#region "Own event handlers"

    private void Page_Load(object sender, System.EventArgs e)
    {
        // Check permissions
        if (!Functions.IsAuthorizedPerResource("CMS.ShoppingCart", "Manage"))
        {
            Functions.RedirectToAccessDenied("CMS.ShoppingCart", "Manage");
            return;
        }

        String path = System.Configuration.ConfigurationSettings.AppSettings["CMSShoppingCartPath"];
        // Add tailing slash
        if (!path.EndsWith("/"))
        {
            path += "/";
        }
        adminurl = ResolveUrl(path + "StoreAdmin/login.aspx");

        adminuser = System.Configuration.ConfigurationSettings.AppSettings["CMSShoppingCartAdmin"];
        adminpass = System.Configuration.ConfigurationSettings.AppSettings["CMSShoppingCartPass"];
        // The script submits loginform as the page loads, so that form must already be in the
        // document when the script runs.
        ltlscript.Text = "<script language=javascript>\r\n   document.loginform.submit();\r\n</script>";
    }
    #endregion
	}
}
