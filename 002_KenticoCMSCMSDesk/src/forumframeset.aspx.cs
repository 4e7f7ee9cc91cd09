using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.Forums;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Summary description for ForumFrameset.
	/// </summary>
	public class ForumFrameset : Page  {
		#region "Lifecycle management"

		private void Page_Load(object sender, System.EventArgs e)
		{
		}
		#endregion    
        
        #region "Web Form Designer generated code"
		#region "Web Form Designer generated code"
		private System.Object designerPlaceholderDeclaration;

		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {    
            this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}
		#endregion
	}
}
