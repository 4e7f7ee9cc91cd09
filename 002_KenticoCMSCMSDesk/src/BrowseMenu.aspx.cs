/*
 * Sets the browse mode, points the browse frame at the right document, and builds the
 * edit/browse/refresh menu. Page_Load first checks the requested expandidpath against the user's
 * starting path with CheckStartingPath. It falls back to the starting path or "/". The browse mode
 * is then derived from "action" or "expandmode" and stored in Session["CMSBrowseMode"]. Script in
 * ltlScript navigates the browse frame through redirBrowse.aspx. The final tmpAction chooses the
 * Refresh target and the highlighted menu item. When multilingual support is on, a culture
 * drop-down is bound and preselected with the preferred culture.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.skmMenuControl;

using Microsoft.VisualBasic;

using MenuItem = Kentico.CMS.skmMenuControl.MenuItem;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk {
    /// <summary>
    /// Summary description.
    /// </summary>
    public partial class BrowseMenu : System.Web.UI.Page {

        #region " Base methods"


        /// <summary>
        /// OnInit base function.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e) {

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
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }


        /// <summary>
        /// Init event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Init(object sender, System.EventArgs e) {

            // Initialize the control
            InitializeComponent();
        }


        /// <summary>
        /// Page load event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Load(object sender, System.EventArgs e) {

            // Common init
            ltlScript.Text = "<script language=\"javascript\">";
            // Cleared only when the path check fails; that suppresses the pop-up window in
            // "browseopen" mode, while the frame itself is still navigated.
            bool callRedirBrowse = true;

            // expandmode is lowercased and trimmed, but action is only lowercased, so " edit" with
            // a space falls to the default branch.
            string tmpMode = ("" + Request.QueryString["expandmode"] + "").ToLower().Trim();
            string tmpAction = ("" + Request.QueryString["action"] + "").ToLower();
            string tmpIDPath = null;

            string tmpExpandIDPath = "" + Request.QueryString["expandidpath"] + "";

            string userStartingPath = "";
            userStartingPath = Functions.GetUsersStartingPath();
            // A non-empty path outside the user's subtree is dropped and an alert is queued; the
            // fallback below then picks the starting path or the root.
            if ((("" + tmpExpandIDPath + "") != "") && (!CheckStartingPath(userStartingPath, tmpExpandIDPath))) {
                tmpExpandIDPath = "";
                ltlScript.Text = ltlScript.Text + " alert('" + ResMan.GetString("BrowseMenu.ErrorNotAllowedToReadDocument").Replace("'", "\\'") + "'); \r\n";
                callRedirBrowse = false;
            }

            // No path
            if (((tmpExpandIDPath + "") == "")) {
                // After this block tmpExpandIDPath is non-empty: the user's starting path if set,
                // else "/".
                if ((userStartingPath + "") != "") {
                    tmpExpandIDPath = userStartingPath;
                }
                else {
                    tmpExpandIDPath = "/";
                }
            }

            // The menu buttons post these actions: the session mode is set and the browse frame
            // reloads its current location through redirBrowse.aspx, keeping the same page.
            switch (tmpAction) {
                case "edit":
                case "browse":
                    if (tmpAction == "edit") {
                        Session["CMSBrowseMode"] = "edit";
                    }
                    else {
                        Session["CMSBrowseMode"] = "browse";
                    }
                    ltlScript.Text = ltlScript.Text + " parent.frames['browse'].location.href = 'redirBrowse.aspx?target=' + parent.frames['browse'].location.href; \r\n";
                    break;


                default:

                    // Decodes expandmode. "browseedit" gives edit. "browseopen<mode>" opens a
                    // pop-up and takes its mode from the suffix. Any other "browse..." gives
                    // browse. Anything not starting with "browse", including empty, gives edit.
                    // For example "browseopenedit" gives tmpTargetMode "openedit" and tmpOpenMode
                    // "edit".
                    if (tmpMode.StartsWith("browse")) {
                        string tmpTargetMode = tmpMode.Substring("browse".Length);
                        if (tmpTargetMode == "edit") {
                            Session["CMSBrowseMode"] = "edit";
                            tmpAction = "edit";
                        }
                        else if (tmpTargetMode.StartsWith("open")) {
                            string tmpOpenMode = tmpTargetMode.Substring("open".Length).ToLower();

                            if (callRedirBrowse) {
                                // The path and mode are script-escaped because they land inside a
                                // single-quoted window.open URL literal.
                                ltlScript.Text = ltlScript.Text + " var openWindow = window.open('" + ResolveUrl("~/cmsdesk") + "/content/BrowseAndEditFrameset.aspx?pathtype=idpath&path=" + EscapeScriptString(tmpExpandIDPath) + "&mode=" + EscapeScriptString(tmpOpenMode) + "',null, 'height=600,width=800,status=yes,toolbar=no,menubar=no,location=no,resizable=yes,left=10,top=10'); openWindow.focus(); \r\n";
                            }

                            // Any open mode other than exactly "edit" is treated as browse.
                            if (tmpOpenMode == "edit") {
                                Session["CMSBrowseMode"] = "edit";
                                tmpAction = "edit";
                            }
                            else {
                                Session["CMSBrowseMode"] = "browse";
                                tmpAction = "browse";
                            }
                        }
                        else {
                            Session["CMSBrowseMode"] = "browse";
                            tmpAction = "browse";
                        }
                    }
                    else {
                        Session["CMSBrowseMode"] = "edit";
                    }

                    // Generate new URL
                    if (tmpExpandIDPath + "" != "") {
                        // The target defaults to the application root and becomes the node's URL
                        // only when the node exists and its culture-free alias path is neither "/"
                        // nor empty.
                        tmpIDPath = Functions.GetWebApplicationVirtualPath();

                        TreeProvider tree = Functions.GetTreeProvider();
                        TreeNode node = tree.SelectSingleNode(tmpExpandIDPath, TreePathTypeEnum.Children);
                        if (node != null) {
                            string tmpPath = Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath")));
                            if ((tmpPath != "/") && (tmpPath + "" != "")) {
                                tmpIDPath = Functions.GetUrlForAliasPath(tmpPath);
                            }
                        }

                        // URL-encoded so the whole target survives as one query value for
                        // redirBrowse.aspx, then script-escaped for the single-quoted literal.
                        ltlScript.Text = ltlScript.Text + " parent.frames['browse'].location.href = 'redirBrowse.aspx?target=" + EscapeScriptString(Server.UrlEncode(tmpIDPath)) + "'; \r\n";
                    }
                    else {
                        // No specific ID parameter
                        ltlScript.Text = ltlScript.Text + " parent.frames['browse'].location.href = 'redirBrowse.aspx?target=' + parent.frames['browse'].location.href; \r\n";
                    }

                    break;
            }

            // Closes the script block; the menu below is server-side and does not write to
            // ltlScript.
            ltlScript.Text = ltlScript.Text + "</script>";

            // Create menu
            MenuItem tmpItem = null;

            // Edit
            tmpItem = new MenuItem();

            tmpItem.Image = "../Design/Buttons/edit.gif";
            tmpItem.MouseOverImage = tmpItem.Image;
            tmpItem.ToolTip = ResMan.GetString("BrowseMenu.Edit");
            // Edit and Browse reload this page with an action, so they go through the
            // "edit"/"browse" case of the switch above.
            tmpItem.JavascriptCommand = "document.location.href='browsemenu.aspx?action=edit';";
            tmpItem.ImageAltText = tmpItem.ToolTip;
            tmpItem.Text = "<br>" + ResMan.GetString("BrowseMenu.Edit");
            tmpItem.MouseOverCssClass = "MenuItemOver";
            tmpItem.CssClass = "MenuItemTD";
            Menu1.Items.Add(tmpItem);

            // Browse mode
            tmpItem = new MenuItem();
            tmpItem.Image = "../Design/Buttons/view.gif";
            tmpItem.MouseOverImage = tmpItem.Image;
            tmpItem.ToolTip = ResMan.GetString("BrowseMenu.Browse");
            tmpItem.JavascriptCommand = "document.location.href='browsemenu.aspx?action=browse';";
            tmpItem.ImageAltText = tmpItem.ToolTip;
            tmpItem.Text = "<br>" + ResMan.GetString("BrowseMenu.Browse");
            tmpItem.MouseOverCssClass = "MenuItemOver";
            tmpItem.CssClass = "MenuItemTD";
            Menu1.Items.Add(tmpItem);

            // Refresh
            tmpItem = new MenuItem();
            tmpItem.Image = "../Design/Buttons/refresh.gif";
            tmpItem.MouseOverImage = tmpItem.Image;
            tmpItem.ToolTip = ResMan.GetString("BrowseMenu.Refresh");
            tmpItem.ImageAltText = tmpItem.ToolTip;

            // Refresh repeats the current mode; any tmpAction other than "browse" maps to the edit
            // reload.
            if (tmpAction == "browse") {
                tmpItem.JavascriptCommand = "document.location.href='browsemenu.aspx?action=browse';";
            }
            else {
                tmpItem.JavascriptCommand = "document.location.href='browsemenu.aspx?action=edit';";
            }

            tmpItem.Text = "<br>" + ResMan.GetString("BrowseMenu.Refresh");
            tmpItem.MouseOverCssClass = "MenuItemOver";
            tmpItem.CssClass = "MenuItemTD";
            Menu1.Items.Add(tmpItem);

            Menu1.Cursor = MouseCursor.Pointer;
            Menu1.Layout = MenuLayout.Vertical;
            Menu1.CssClass = "ContentMenu";
            Menu1.HighlightLastSelectedItem = true;

            // The indexes follow the order items were added: 0 is Edit, 1 is Browse.
            if (tmpAction == "browse") {
                Menu1.HighlightedItemIndexByDefault = 1;
            }
            else {
                Menu1.HighlightedItemIndexByDefault = 0;
            }

            // Mulitlingual support - Language menu
            if (Functions.UseMultilingualSupport()) {
                string tmpCultureCode = null;
                DataSet dsData = null;
                GeneralConnection conn = Functions.GetTreeProvider().Connection;
                ListItem liData = null;

                // Get preferred culture and required data
                tmpCultureCode = Functions.GetPreferredContentCultureCode();
                // Results are ordered by CultureDisplayName, which sets the drop-down order.
                dsData = conn.ExecuteQuery("cms.culture.selectbypath", null, "", " CultureDisplayName ");

                // Create new drop down
                lstCultures.DataSource = dsData.Tables[0];
                lstCultures.DataValueField = "CultureCode";
                lstCultures.DataTextField = "CultureDisplayName";
                lstCultures.DataBind();
                // A culture change reloads the browse frame through redirBrowse.aspx with a
                // culture parameter, which replaces any existing lang= parameter there.
                lstCultures.Attributes.Add("onchange", "javascript:parent.frames['browse'].location.href = 'redirBrowse.aspx?target=' + parent.frames['browse'].location.href + '&culture=' + this.value;");

                foreach (ListItem liItem in this.lstCultures.Items) {
                    liData = liItem;
                    // The comparison ignores case and surrounding spaces; if several codes match,
                    // the last one stays selected.
                    if (liData.Value.ToLower().Trim() == tmpCultureCode.ToLower().Trim()) {
                        lstCultures.SelectedValue = liData.Value;
                    }
                }

                // Show the culture menu
                lblCulture.Text = ResMan.GetString("ContentMenu.CultureLabel");
                lblCulture.Visible = true;
            }
            else {
                // Hide the culture menu
                lstCultures.Attributes.Add("style", "display:none");
                lblCulture.Visible = false;
            }
        }


        /// <summary>
        /// Resolves both ID paths to nodes and strips the culture from their alias paths. It allows
        /// equality or a descendant prefix, and either node missing returns false. For example,
        /// user "/Products" allows "/Products/Phones" but rejects "/ProductsOld" because of the
        /// appended slash. For a root user, TrimEnd yields "" and the prefix "/", so every alias
        /// path passes.
        /// </summary>
        private bool CheckStartingPath(string userIdPath, string expandIdPath) {

            string userAliasPath = "";
            string expandAliasPath = "";

            // Get tree provider
            TreeProvider tree = Functions.GetTreeProvider();

            // Try to get user starting path
            TreeNode userNode = tree.SelectSingleNode(userIdPath, TreePathTypeEnum.Children);
            if (userNode == null) {
                return false;
            }
            userAliasPath = Functions.RemoveCultureFromAliasPath(Convert.ToString(userNode.GetValue("AliasPath")));

            // ExpandId corresponds to real document
            userNode = tree.SelectSingleNode(expandIdPath, TreePathTypeEnum.Children);
            if (userNode == null) {
                return false;
            }
            expandAliasPath = Functions.RemoveCultureFromAliasPath(Convert.ToString(userNode.GetValue("AliasPath")));

            // Check path
            return (expandAliasPath == userAliasPath) || expandAliasPath.StartsWith(userAliasPath.TrimEnd('/') + "/");
        }


        /// <summary>
        /// Same character mapping as the tree-data page: hex escapes for angle brackets and
        /// ampersand, backslash escapes for quotes, backslash and line breaks.
        /// </summary>
        private static string EscapeScriptString(string value) {
            StringBuilder sb = new StringBuilder();
            foreach (char c in "" + value) {
                switch (c) {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\\""); break;
                    case '<': sb.Append("\\x3C"); break;
                    case '>': sb.Append("\\x3E"); break;
                    case '&': sb.Append("\\x26"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\u2028': sb.Append("\\u2028"); break;
                    case '\u2029': sb.Append("\\u2029"); break;
                    default: sb.Append(c); break;
                }
            }
            return sb.ToString();
        }

        #endregion

    }
}
