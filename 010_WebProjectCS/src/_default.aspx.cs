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

    public partial class _default : System.Web.UI.Page
    {
        protected QueryRepeater CMSRepeater1;
        protected Kentico.CMS.CMSControls.CMSViewer CMSViewer1;
        protected Kentico.CMS.CMSControls.CMSEditModeButtons CMSEditModeButtons1;
        protected Kentico.CMS.CMSControls.CMSEditModeButtons CMSEditModeButtons2;
        protected Kentico.CMS.CMSControls.QueryDataList QueryDataList1;

        /// <summary>
        /// Page_Load does no work of its own; the declared repeater, viewer and edit buttons set up
        /// their content from their markup settings.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// InitializeComponent must run before base.OnInit so the Load handler is wired up before
        /// the page's load phase fires.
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
