/*
 * Calls MetadataProvider.ClearMetadata on every request and renders a script that alerts the
 * localized confirmation text.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class ReloadMetadata : Page
    {
        #region "Variables"

        protected Literal ltlScript;

        #endregion

        #region "Page events"

        private void Page_Init(object sender, EventArgs e)
        {
            this.InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            MetadataProvider.ClearMetadata();
            // Appending an empty string turns a null resource string into empty text, and single
            // quotes are escaped so the message cannot end the JavaScript string literal early.
            this.ltlScript.Text = "<script language=\"JavaScript\"> alert('" + (ResMan.GetString("ReloadMetadata.Reloaded") + "").Replace("'", "\\'") + "'); </script>";
        }

        #endregion

        #region "Web Form Designer generated code"

        protected override void OnInit(EventArgs e)
        {
            this.InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
        }

        #endregion
    }
}
