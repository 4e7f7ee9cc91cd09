/*
 * Checks Read permission on CMS.Files, then sets the localized caption of the root node and the
 * tree's loading text. Nothing else about the tree is configured in this class.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk {
	public class FileManagerTree : System.Web.UI.Page {


		protected System.Web.UI.WebControls.Literal ltlRootNode;
		protected Kentico.CMS.CMSControls.Tree Tree1;
		private object designerPlaceholderDeclaration;


		#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);			
		}
	
		private void Page_Init(object sender, System.EventArgs e) {
			InitializeComponent();
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e) {
			
			// Returns straight after redirecting, so neither caption is set for a user without
			// Read rights.
			if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read")) 
            {
                Functions.RedirectToAccessDenied("CMS.Files", "Read");
                return;
            }

            // Localized text
            this.ltlRootNode.Text = ResMan.GetString("FileManagerTree.Root");
            this.Tree1.TextWhenLoading = ResMan.GetString("FileManagerTree.Loading");
		}


		/// <summary>
		/// InitializeComponent runs before base.OnInit, so Page_Load is subscribed before Init is
		/// raised.
		/// </summary>
		override protected void OnInit(EventArgs e) {
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
