/*
 * Prepares the administration tree page. After a Read permission check on CMS.Administration, the
 * Load handler puts the localized root caption into a literal and gives the Tree control the text
 * it shows while loading.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
	using Kentico.CMS.CMSControls;
    
    
    public class AdministrationTree : System.Web.UI.Page {
        
        protected System.Web.UI.WebControls.Literal ltlRootNode;
        protected Kentico.CMS.CMSControls.Tree Tree1;
		protected Literal ltlLoadingText;
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e) {
			// Without Read permission the user is redirected, and the return keeps both captions
			// from being set.
			if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.Administration", "Read");
				return;
			}

			ltlRootNode.Text = ResMan.GetString("AdministrationTree.Root");
			this.Tree1.TextWhenLoading = ResMan.GetString("AdministrationTree.Loading");
		}
        
        protected override void OnInit(EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
