/*
 * Web page that points a viewer control at the path given in the idpath query-string value and
 * sets it to live-site mode on every load.
 */
using System;
using System.Web.UI;
using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;

namespace ControlsExamplesVB
{
    public partial class viewDocument : System.Web.UI.Page
    {
        protected Kentico.CMS.CMSControls.CMSViewer CMSViewer1;
        private object designerPlaceholderDeclaration;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        #region "Page methods"

        private void Page_Load(object sender, System.EventArgs e)
        {
            // The query value is passed through unchanged; if idpath is missing, the indexer
            // returns null and the viewer gets a null path.
            CMSViewer1.SelectNodesPath = Request.QueryString["idpath"];
            // These settings are applied again on every Load, postbacks included.
            CMSViewer1.SelectNodesPathType = TreePathTypeEnum.Single;
            CMSViewer1.ViewMode = CMSViewerViewModeEnum.LiveSite;
        }

        #endregion
    }
}
