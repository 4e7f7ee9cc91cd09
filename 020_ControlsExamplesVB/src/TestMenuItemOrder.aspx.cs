/*
 * Web page that holds several menu, tab and tree controls and wires its Load handler during
 * initialization; no control properties are set in code.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Kentico.CMS;
using Kentico.CMS.CMSControls;

namespace ControlsExamplesVB
{
    public class TestMenuItemOrder : System.Web.UI.Page
    {
        /// <summary>
        /// Protected control fields are matched by ID to the controls declared in the page markup.
        /// </summary>
        protected Kentico.CMS.CMSControls.CMSMenu CMSMenu1;
        protected Kentico.CMS.CMSControls.CMSTreeMenu CMSTreeMenu1;
        protected Kentico.CMS.CMSControls.CMSListMenu Horizontal;
        protected Kentico.CMS.CMSControls.CMSTabControl CMSTabControl1;
        protected Kentico.CMS.CMSControls.CMSListMenu ListMenu;
        private object designerPlaceholderDeclaration;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
        }

        protected override void OnInit(System.EventArgs e)
        {
            // Subscribes Page_Load before base.OnInit runs, so the handler is in place before the
            // page raises Load.
            InitializeComponent();
            base.OnInit(e);
        }

        #region "Page methods"

        /// <summary>
        /// Left empty, so the menu controls get nothing from code on Load.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {

        }

        #endregion
    }
}
