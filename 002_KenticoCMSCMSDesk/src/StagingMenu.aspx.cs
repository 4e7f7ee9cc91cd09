/*
 * Builds the tab bar for the staging section, where each tab has a localized label and a
 * JavaScript snippet that loads its page into the parent frameset's frame named working.
 */
using System;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class StagingMenu : System.Web.UI.Page
    {
        #region "Controls"

        protected System.Web.UI.WebControls.HyperLink lnkApproveChanges;
        protected System.Web.UI.WebControls.HyperLink lnkManageServers;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected Kentico.CMS.CMSControls.BasicTabControl TabControl1;

        #endregion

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
            // Two tabs by four columns; column 0 holds each label and column 1 the client script,
            // while columns 2 and 3 stay null.
            string[,] tabs = new string[2, 4];

            this.lblHeader.Text = ResMan.GetString("StagingMenu.Header");

            tabs[0, 0] = ResMan.GetString("StagingMenu.ApproveChanges");
            // Loads ApproveChanges.aspx into the working frame, and the ManageServers tab below
            // follows the same pattern.
            tabs[0, 1] = "parent.frames['working'].location.href='ApproveChanges.aspx';";
            tabs[1, 0] = ResMan.GetString("StagingMenu.ManageServers");
            tabs[1, 1] = "parent.frames['working'].location.href='ManageServers.aspx';";

            this.TabControl1.Tabs = tabs;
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
