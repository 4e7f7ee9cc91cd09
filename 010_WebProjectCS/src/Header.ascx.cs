namespace WebProjectCS
{
    using System;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Web.UI.HtmlControls;

    using Kentico.CMS.CMSControls;

    public partial class Header : System.Web.UI.UserControl
    {
        protected CMSEditModeButtons CMSEditModeButtons1;
        protected System.Web.UI.HtmlControls.HtmlTable DemoInfo;
        protected CMSTabControl CMSTabControl1;

        /// <summary>
        /// The demo notice is shown only to visitors who are not signed in.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Display demo inforamation to unathenticated visitors
            if (Context.User.Identity.IsAuthenticated == true)
            {
                DemoInfo.Visible = false;
            }
            else
            {
                DemoInfo.Visible = true;
            }
        }

        /// <summary>
        /// The handler must be attached before base.OnInit so Page_Load is registered for this
        /// control's load phase.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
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
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }
    }
}
