/*
 * Fills the help header page on each load: the topic text box gets the topic query value and the
 * header label gets its localized text.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace Kentico.CMS.CMSDesk
{
    public class HelpHeader : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.TextBox txtTopic;
        protected System.Web.UI.WebControls.Label lblHeader;

        #region "Web Form Designer generated code "
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);

        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Required by the Web Form Designer
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion

        private void Page_Load(object sender, System.EventArgs e)
        {
            // Concatenating with "" turns a missing topic into an empty string. This also runs on
            // postbacks, so the box is reset to the query value each time.
            txtTopic.Text = "" + Request.QueryString["topic"] + "";
            lblHeader.Text = ResMan.GetString("HelpHeader.Header");
        }

    }

}
