using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace Kentico.CMS.CMSDesk {
	/// <summary>
	/// Summary description for defaultBrowse.
	/// </summary>
	public partial class defaultBrowse : System.Web.UI.Page {
		
		/// <summary>
		/// OnInit base function.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnInit(EventArgs e) {

			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {   
            this.Load += new System.EventHandler(this.Page_Load);
		}

		#region " Page methods"

		private void Page_Init(object sender, System.EventArgs e) {

			// Initialize the control
			InitializeComponent();
		}

		private void Page_Load(object sender, System.EventArgs e) {}

		#endregion
	}
}
