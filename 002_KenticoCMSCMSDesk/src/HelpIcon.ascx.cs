/*
 * User control that renders a help icon linking to the help frameset in a new window, passing its
 * topic. The topic is kept in ViewState so it survives postbacks. The link root comes from the
 * CMSDeskVirtualPath setting, or "~/cmsdesk" when that setting is empty.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
    public class HelpIcon : System.Web.UI.UserControl
    {
        protected System.Web.UI.WebControls.HyperLink lnkHelp;
        protected System.Web.UI.WebControls.Literal ltlHelp;

        #region "Web Form Designer generated code "
        private object designerPlaceholderDeclaration;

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

        public string HelpTopic
        {
            get
            {
                // Convert.ToString turns a missing ViewState entry into "", so the link then
                // carries an empty topic.
                return Convert.ToString(ViewState["HelpTopic"]);
            }
            set
            {
                ViewState["HelpTopic"] = value;
            }
        }


        public string RootPath
        {
            get
            {
                string path = null;

                path = ConfigurationSettings.AppSettings["CMSDeskVirtualPath"];

                if ("" + path + "" == "")
                {
                    path = "~/cmsdesk";
                }

                // Trimming the trailing slash keeps "/Help/..." from doubling it: "~/cmsdesk/"
                // becomes "~/cmsdesk".
                if (path.EndsWith("/"))
                {
                    path = path.TrimEnd('/');
                }

                // ResolveUrl expands "~" to the application root; with the application at "/site",
                // "~/cmsdesk" becomes "/site/cmsdesk".
                return ResolveUrl(path);

            }
            set
            {
                ViewState["RootPath"] = value;
            }
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            // Both the link and the icon image are built from RootPath, so they move together when
            // the setting changes.
            ltlHelp.Text = "<a target=\"_blank\" href=\"" + RootPath + "/Help/HelpFrameset.aspx?topic=" + HelpTopic + "\"><img src=\"" + RootPath + "/Design/Buttons/Help.gif\" border=\"0\"></a>";
        }
    }
}
