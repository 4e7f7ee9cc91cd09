/*
 * Backs a page that does no server-side work of its own. OnInit calls InitializeComponent, which
 * hooks the empty Page_Load to the Load event, so anything this page shows comes from its markup.
 */
using System;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSDesk
{
	public class ConfigurationFrameset : System.Web.UI.Page
    {
        #region "Web form events"
		
        private void Page_Load(object sender, System.EventArgs e)
		{
			
		}

        #endregion


        #region "Web Form Designer generated code"

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        #endregion

    }
}
