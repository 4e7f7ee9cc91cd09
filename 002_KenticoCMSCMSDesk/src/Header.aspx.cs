/*
 * Builds the top frame of the desk. It checks that the user's starting path exists, fills labels
 * for user, assembly version, database name and edition, then chooses module tabs from permission
 * checks and appSettings. Tabs are gathered as a string of letters (C, F, T, A, M) and laid out as
 * rows of a two-dimensional array after a fixed My Desk row and an optional Browse row, which goes
 * to the tab control. Navigation is done by script placed in ltlScript that sets the location of
 * the parent's 'desktop' frame. ShowPage and DoSignOut each replace that script, so the last one
 * called in a request decides where the frame goes.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.EventLog;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.WorkflowEngine;
using Kentico.LicenseProvider;

using Microsoft.VisualBasic;


namespace Kentico.CMS.CMSDesk
{
    public class Header : System.Web.UI.Page
    {

        #region "Controls"

        protected Kentico.CMS.CMSControls.SignOutButton SignOutButton1;
        protected System.Web.UI.WebControls.Label lblCurrentUser;
        protected System.Web.UI.WebControls.Label lblVersion;
        protected Kentico.CMS.CMSControls.BasicTabControl TabControl1;
        /// <summary>
        /// Holds the only script this page emits; it is cleared on load and then set by ShowPage or
        /// DoSignOut.
        /// </summary>
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Label lblDBName;
        protected System.Web.UI.WebControls.Label lblEdition;

        // Placeholder declaration required by the Web Form Designer
        private object designerPlaceholderDeclaration;

        #endregion


        #region "Event handling"

        override protected void OnInit(EventArgs e)
        {
            InitializeComponent();
            // InitializeComponent runs before base.OnInit, so the Load and BeforeSignOut handlers
            // are attached before those events can fire.
            base.OnInit(e);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.SignOutButton1.BeforeSignOut += new Kentico.CMS.CMSControls.SignOutButton.BeforeSignOutEventHandler(this.DoSignOut);
        }

        /// <summary>
        /// Page init event handles intialization.
        /// </summary>
        /// <param name="sender">Object sender.</param>
        /// <param name="e">Event arguments.</param>
        private void Page_Init(object sender, EventArgs e)
        {
            // CODEGEN: This method call is required by the ASP.NET Web Form Designer.
            InitializeComponent();
        }

        /// <summary>
        /// Page load event handles initialization.
        /// </summary>
        /// <param name="sender">Object sender.</param>
        /// <param name="e">Event arguments.</param>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Check Content permissions and add Content tree menu item
            TreeProvider tree = Functions.GetTreeProvider();
            string tabs = "";
            string dbName = null;
            int i = 0;
            string url = null;

            // Check if starting path is displayed
            if (tree.SelectSingleNode(Functions.GetUsersStartingAliasPath(), TreePathTypeEnum.AliasPath) == null)
            {
                // Returning here leaves the labels and tabs unset; only the script that loads
                // InvalidStartingPath.aspx into the desktop frame is emitted.
                ShowPage("InvalidStartingPath.aspx");
                return;
            }

            // Note name of database
            tree.Connection.DataConnection.Open();
            // The connection is opened only to read its database name, then closed straight away.
            dbName = tree.Connection.DataConnection.NativeConnection.Database;
            tree.Connection.DataConnection.Close();

            lblCurrentUser.Text = ResMan.GetString("Header.UserName") + "&nbsp;" + User.Identity.Name;
            // Shows the major, minor and build numbers of the assembly that defines the tree
            // provider's type, e.g. 2.1.3.
            lblVersion.Text = ResMan.GetString("Header.Version") + "&nbsp;" + tree.GetType().Assembly.GetName().Version.Major + "." + tree.GetType().Assembly.GetName().Version.Minor + "." + tree.GetType().Assembly.GetName().Version.Build;
            lblDBName.Text = ResMan.GetString("Header.DBName") + "&nbsp;" + dbName;
            ltlScript.Text = "";

            // Add edition information to the version header if necessary
            lblEdition.Text = ResMan.GetString("Header.Edition") + "&nbsp;";
            // Only product code CX gives Express; any other code shows Professional.
            if (LicenseManager.GetProductCode() == "CX")
            {
                lblEdition.Text += "Express";
            }
            else
            {
                lblEdition.Text += "Professional";
            }

            // Authentication type is Forms then display signout button
            if ((Strings.Trim(Strings.LCase(User.Identity.AuthenticationType + ""))) == "forms")
            {
                SignOutButton1.Visible = true;
            }
            else
            {
                SignOutButton1.Visible = false;
            }

            // Check permissions for modules
            if (Functions.IsAuthorizedPerResource("CMS.Content", "ExploreTree") |
                Functions.IsAuthorizedPerNode(Functions.GetUsersStartingPath(), TreePathTypeEnum.IDPath, NodePermissionsEnum.ExploreTree) |
                (ConfigurationSettings.AppSettings["CMSAllowUnfoldingOfAnyDocument"] + "").ToLower().Trim() == "true")
            {
                tabs += "C";
            }
            // Unlike the Content setting, this one must be exactly "true", so "True" hides the
            // Files tab.
            if (Functions.IsAuthorizedPerResource("CMS.Files", "Read") && (ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] != null) && (ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] == "true"))
            {
                tabs += "F";
            }

            if (Functions.IsAuthorizedPerResource("CMS.Tools", "Read"))
            {
                // The Tools tab shows when the setting is missing or has any value other than
                // exactly "false".
                if ((ConfigurationSettings.AppSettings["CMSShowToolsModule"] == null) || ((ConfigurationSettings.AppSettings["CMSShowToolsModule"] != "false")))
                {
                    tabs += "T";
                }
            }
            if (Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
            {
                tabs += "A";
            }
            if (Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                tabs += "M";
            }

            // Check permissions based on setting
            bool bContent = true;
            // The setting is a semicolon-separated role list; membership in any listed role hides
            // the Content module.
            if (Functions.GetConfigValue("CMSHideContentModuleFromRoles") + "" != "")
            {
                TreeSecurityProvider ts = new TreeSecurityProvider(Functions.GetTreeProvider());
                string[] roles = Functions.GetConfigValue("CMSHideContentModuleFromRoles").Split(';');
                for (int j = 0; j <= roles.GetUpperBound(0); j++)
                {
                    if (ts.IsInRole(roles[j]))
                    {
                        bContent = false;
                    }
                }
            }

            if (tabs + "" == "")
            {
                // This check runs before C is removed for hidden roles, so a user whose only tab
                // is Content still gets a header with My Desk.
                ShowPage("NoPermissions.aspx");
                return;
            }

            // alloc space for tabs - in used and on
            string[,] tabbuttons;
            int startId = 0;
            if (bContent)
            {
                if ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] != null) && ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] + "").ToLower() == "true"))
                {
                    // Row count is the module letters plus My Desk, plus one more for Browse when
                    // CMSUseSiteModule is true. For example, tabs "CTA" with the site module on
                    // gives 5 rows: My Desk, Browse, Content, Tools, Administration. Only columns
                    // 0 and 1 are filled here.
                    tabbuttons = new string[tabs.Length + 2, 4];
                }
                else
                {
                    tabbuttons = new string[tabs.Length + 1, 4];
                }
                startId = 1;
            }
            else
            {
                // Removing C here keeps the array size and the loop below in step with the tabs
                // actually shown.
                tabs = tabs.Replace("C", "");
                if ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] != null) && ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] + "").ToLower() == "true"))
                {
                    tabbuttons = new string[tabs.Length + 2, 4];
                }
                else
                {
                    tabbuttons = new string[tabs.Length + 1, 4];
                }
                startId = 1;
            }

            tabbuttons[0, 0] = ResMan.GetString("Header.MyDesk");
            // Column 0 is the caption and column 1 is client script that changes the location of
            // the desktop frame.
            tabbuttons[0, 1] = "parent.frames['desktop'].location.href='MyDesk/MyDeskFrameset.aspx';";

            if ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] != null) && ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] + "").ToLower() == "true"))
            {
                tabbuttons[startId, 0] = ResMan.GetString("Header.Browse");
                tabbuttons[startId, 1] = "parent.frames['desktop'].location.href='browse/default.aspx';";
                // startId becomes the row where the first module tab goes: 1 without Browse, 2
                // with it.
                startId += 1;
            }

            // Check if we need to open document - redirect
            if ((Request.QueryString["expandmode"] + "").ToLower().StartsWith("browse"))
            {
                // Index 1 is the Browse row when the site module is on; the browse page receives
                // the encoded expand path and mode.
                TabControl1.SelectedTab = 1;
                ShowPage("browse/default.aspx?expandidpath=" + EncodeQueryValue(Request.QueryString["expandidpath"]) + "&expandmode=" + EncodeQueryValue(Request.QueryString["expandmode"]));
            }

            // Each letter at position i goes to row i + startId, so the row order follows the
            // order in which the letters were added above.
            for (i = 0; i <= tabs.Length - 1; i++)
            {
                switch (tabs[i])
                {
                    case 'C':      // Content tab
                        if (bContent)
                        {
                            tabbuttons[i + startId, 0] = ResMan.GetString("Header.Content");

                            // Get the right page
                            url = "content/contentframeset.aspx?expandmode=" + EncodeQueryValue(Request.QueryString["expandmode"]) + "&expandidpath=" + EncodeQueryValue(Request.QueryString["expandidpath"]);
                            tabbuttons[i + startId, 1] = "parent.frames['desktop'].location.href='" + url + "';";

                            // Expand requested node
                            if ((Request.QueryString["expandidpath"] + "" != "") && !(Request.QueryString["expandmode"] + "").ToLower().StartsWith("browse"))
                            {
                                TabControl1.SelectedTab = i + 2;
                                ShowPage(url);
                            }
                        }
                        break;

                    case 'F':     // File manager tab
                        tabbuttons[i + startId, 0] = ResMan.GetString("Header.Files");
                        tabbuttons[i + startId, 1] = "parent.frames['desktop'].location.href='filemanager/filemanagerframeset.aspx';";
                        break;

                    case 'A':     // Administration tab
                        tabbuttons[i + startId, 0] = ResMan.GetString("Header.Administration");
                        tabbuttons[i + startId, 1] = "parent.frames['desktop'].location.href='administration/administrationframeset.aspx';";
                        break;

                    case 'T':     // Tools tab
                        tabbuttons[i + startId, 0] = ResMan.GetString("Header.Tools");
                        tabbuttons[i + startId, 1] = "parent.frames['desktop'].location.href='tools/toolsframeset.aspx';";
                        break;

                    case 'M':     // Meta designer tab
                        tabbuttons[i + startId, 0] = ResMan.GetString("Header.MetaDesigner");
                        tabbuttons[i + startId, 1] = "parent.frames['desktop'].location.href='metadesigner/metadesignerframeset.aspx';";
                        break;
                }
            }

            // Tabs are assigned last, after every row is filled; early returns above never reach
            // this line.
            TabControl1.Tabs = tabbuttons;
        }

        #endregion


        #region "Private methods"

        /// <summary>
        /// Encodes a value for use as a query string parameter.
        /// </summary>
        /// <param name="value">Value to encode.</param>
        private static string EncodeQueryValue(string value)
        {
            // Null becomes an empty string. Apostrophes are encoded as well because the result is
            // placed inside single-quoted JavaScript strings.
            return HttpUtility.UrlEncode(value + "").Replace("'", "%27");
        }


        /// <summary>
        /// Shows page for documents desk.
        /// </summary>
        /// <param name="url">Url of the page to show.</param>
        private void ShowPage(string url)
        {
            ltlScript.Text = "<script language=\"javascript\">";
            // The URL is inserted into a single-quoted script literal as given, so callers encode
            // the query values they add.
            ltlScript.Text += " parent.frames['desktop'].location.href='" + url + "'; ";
            ltlScript.Text += "</script>";
        }


        #region "Event handlers"

        /// <summary>
        /// Hanlder for Sign Out button.
        /// </summary>
        private void DoSignOut()
        {
            // Remove session variables
            Session["CMSUserID"] = null;

            // Set session properties
            Session["CMSPreferredCulture"] = null;
            Session["CMSUserPreferredUICulture"] = null;
            // After sign-out the browse mode is set back to "browse" rather than cleared like the
            // other values.
            Session["CMSBrowseMode"] = "browse";

            // Redirect the parent window to the application root
            ltlScript.Text = "<script language=\"javascript\">";
            // Changes the location of the parent window rather than the desktop frame, so the
            // whole frameset is replaced by the application root.
            ltlScript.Text += " parent.window.location='" + ResolveUrl(Functions.GetWebApplicationVirtualPath()) + "'; ";
            ltlScript.Text += "</script>";
        }

        #endregion
        #endregion
    }
}
