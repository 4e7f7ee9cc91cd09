using System;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Frameset host page; it has no server-side logic.
    /// </summary>
    public class StagingFrameset : System.Web.UI.Page
    {
        #region "Page events"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Include the initialization of the page's components
            this.InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
        }

        #endregion

        protected override void OnInit(System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
