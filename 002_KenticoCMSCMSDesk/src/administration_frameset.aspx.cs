/*
 * Page class for the administration frameset; it only attaches a Load handler with an empty body,
 * so it adds no server-side behaviour of its own.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    
    
    public class AdministrationFrameset : System.Web.UI.Page {
        
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }
        
        private void Page_Load(object sender, System.EventArgs e) {
        }
        
        protected override void OnInit(EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
