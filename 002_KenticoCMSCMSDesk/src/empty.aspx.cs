/*
 * Builds the content-frame toolbar and the culture selector for the document given by IDPath.
 * Page_Load finds the node and may switch to the culture version named by the culture query value.
 * It then adds menu items depending on configuration and permissions, highlights the item that
 * matches mode, and picks one of two script panels based on whether the class uses versioning.
 * Finally it binds the list of cultures and writes client script with the mode value. Query values
 * written into script pass through EncodeScriptString.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Configuration;
using System.Text;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.skmMenuControl;
using MenuItem = Kentico.CMS.skmMenuControl.MenuItem;

namespace Kentico.CMS.CMSDesk
{
    public class BrowseAndEditEmptyPage : System.Web.UI.Page
    {
        #region "Variables"
        /// <summary>
        /// Shown instead of pnlEmptyScript when the class does not use versioning, in delete mode,
        /// or when closeandupdate=1; the two panels are never both visible.
        /// </summary>
        protected System.Web.UI.WebControls.Panel pnlRefreshScript;
        protected System.Web.UI.WebControls.Panel pnlEmptyScript;

        protected Kentico.CMS.skmMenuControl.Menu Menu2;

        protected System.Web.UI.WebControls.Label lblCulture;
        protected System.Web.UI.WebControls.DropDownList lstCultures;

        protected System.Web.UI.WebControls.Literal ltlDeleteScript;
        protected System.Web.UI.WebControls.Literal ltlScript;
        /// <summary>
        /// Holds a hidden input with the window-close confirmation text, written on the first
        /// request only.
        /// </summary>
        protected System.Web.UI.WebControls.Literal ltlConfirmWindowClose;
        #endregion

        #region "Web Form Designer generated code"

        //Required by the Web Form Designer.
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Wires only Load; this page has no other server-side events.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }

        #endregion

        #region "Page events"

        // Must be declared here to allow access from ASPX
        protected string closeAndUpdate;

        /// <summary>
        /// Reads IDPath, culture, mode, classname and closeandupdate from the query string and
        /// builds the whole page from them.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Menu
            MenuItem item = null;

            // Appending "" turns a missing parameter into an empty string instead of null.
            string idpath = Request.QueryString["IDPath"] + "";

            Kentico.CMS.TreeEngine.TreeNode newNode = null;
            TreeProvider tree = Functions.GetTreeProvider();

            string urlCulture = Request.QueryString["culture"] + "";

            // Button 'OK' has not been pressed
            if (!this.Page.IsPostBack)
            {
                // Skipped on postbacks.
                this.ltlConfirmWindowClose.Text = "<input id=\"closeConfirmationText\" type=\"hidden\" value=\"" + Server.HtmlDecode(ResMan.GetString("BrowseAndEditEmptyPage.ConfirmClose")) + "\">";
            }

            // Get the document
            newNode = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);

            // Switch to special culture version by path
            if (Functions.UseMultilingualSupport() & (urlCulture + "" != ""))
            {
                // Get the document
                string aliaspath = Convert.ToString(newNode.GetValue("AliasPath"));
                // Example: with culture "en-us" and a stripped alias path "/news", this looks up
                // "/en-us/news" across all languages.
                newNode = tree.SelectSingleNode("/" + urlCulture + Functions.RemoveCultureFromAliasPath(aliaspath), TreePathTypeEnum.AllLanguages);

                // If no culture version exists, newNode is null and idpath keeps its original
                // value.
                if (newNode != null)
                {
                    // Switching idpath makes the permissions check below apply to the culture
                    // version.
                    idpath = Convert.ToString(newNode.GetValue("idpath"));
                }
            }

            // View mode
            item = new MenuItem();
            // Items are added in this order: view, edit, properties, optional lock, history,
            // publish, optional permissions, optional relationships. The highlight indexes in the
            // mode switch depend on this order.
            item.Image = "../Design/Buttons/view.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.View");
            item.JavascriptCommand = "ChooseMode('view');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconView");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Edit
            item = new MenuItem();
            item.Image = "../Design/Buttons/edit.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Edit");
            item.JavascriptCommand = "ChooseMode('edit');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconEdit");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Properties
            item = new MenuItem();
            item.Image = "../Design/Buttons/properties.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Properties");
            item.JavascriptCommand = "ChooseMode('properties');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconProperties");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Show the lock item unless CMSUseCheckinCheckout is false
            if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] != "false")
            {
                // Lock/Unlock
                item = new MenuItem();
                // Leaving out this item moves history from index 4 to 3, which the history case
                // accounts for.
                item.Image = "../Design/Buttons/lock.gif";
                item.MouseOverImage = item.Image;
                item.ToolTip = ResMan.GetString("ContentMenu.Lock");
                item.JavascriptCommand = "ChooseMode('lock');";
                item.ImageAltText = item.ToolTip;
                item.Text = "<br>" + ResMan.GetString("ContentMenu.IconLock");
                item.MouseOverCssClass = "MenuItemOver";
                item.CssClass = "MenuItemTD";
                Menu2.Items.Add(item);
            }

            // History
            item = new MenuItem();
            item.Image = "../Design/Buttons/history.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.History");
            item.JavascriptCommand = "ChooseMode('history');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconHistory");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Publish
            item = new MenuItem();
            item.Image = "../Design/Buttons/publish.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Publish");
            item.JavascriptCommand = "ChooseMode('publish');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconPublish");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);


            // Check modifypermissions for each document
            if (Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.ModifyPermissions) | Functions.IsAuthorizedPerResource("CMS.Content", "modifypermissions"))
            {
                // Permissions
                item = new MenuItem();
                // Added when either node-level or resource-level modifypermissions holds; both
                // checks are evaluated.
                item.Image = "../Design/Buttons/permissions.gif";
                item.MouseOverImage = item.Image;
                item.ToolTip = ResMan.GetString("ContentMenu.Permissions");
                item.JavascriptCommand = "ChooseMode('permissions');";
                item.ImageAltText = item.ToolTip;
                item.Text = "<br>" + ResMan.GetString("ContentMenu.IconPermissions");
                item.MouseOverCssClass = "MenuItemOver";
                item.CssClass = "MenuItemTD";
                Menu2.Items.Add(item);
            }

            // Relationships   
            if (Functions.GetConfigValue("CMSEnableRelationships").ToLower().Trim() != "false")
            {
                // Relationships
                item = new MenuItem();
                // The value is lowered and trimmed, so "False " also hides this item; any other
                // value shows it.
                item.Image = "../Design/Buttons/relationships.gif";
                item.MouseOverImage = item.Image;
                item.ToolTip = ResMan.GetString("ContentMenu.Relationships");
                item.JavascriptCommand = "ChooseMode('relationships');";
                item.ImageAltText = item.ToolTip;
                item.Text = "<br>" + ResMan.GetString("ContentMenu.IconRelationships");
                item.MouseOverCssClass = "MenuItemOver";
                item.CssClass = "MenuItemTD";
                Menu2.Items.Add(item);
            }


            
            // Hand cursor for menu
            Menu2.Cursor = MouseCursor.Hand;

            // Menu layout
            Menu2.Layout = MenuLayout.Horizontal;
            Menu2.CssClass = "ContentMenu";

            // Select mode
            switch (Request.QueryString["mode"].ToLower().Trim())
            {
                // Modes not listed, such as publish, permissions, relationships or delete, leave
                // the menu's default highlight unchanged.
                case "view":
                    Menu2.HighlightedItemIndexByDefault = 0;
                    break;
                case "edit":
                    Menu2.HighlightedItemIndexByDefault = 1;
                    break;
                case "properties":
                    Menu2.HighlightedItemIndexByDefault = 2;
                    break;
                case "lock":
                    Menu2.HighlightedItemIndexByDefault = 3;
                    break;
                case "history":
                    if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] != "false")
                    {
                        // With the lock item present: view 0, edit 1, properties 2, lock 3,
                        // history 4.
                        Menu2.HighlightedItemIndexByDefault = 4;
                    }
                    else
                    {
                        Menu2.HighlightedItemIndexByDefault = 3;
                    }
                    break;
            }

            // Get the document class name
            string className = Request.QueryString["classname"] + "";

            if (className + "" == "" && newNode != null)
            {
                // An explicit classname query value takes precedence; the node's class is used
                // only when none is given and a node was found.
                className = newNode.ClassName;
            }

            // The class row's UseVersioning field chooses between the script panels below.
            DataRow drc = ClassInformationProvider.GetClassRow(className, tree);

            // Check if the class usesversioning
            if (Convert.ToBoolean(drc["UseVersioning"]) & Request.QueryString["mode"].ToLower().Trim() != "delete")
            {
                // Refresh tree node path
                this.pnlRefreshScript.Visible = false;
                // Versioned classes show the empty script panel unless the mode is delete.
                this.pnlEmptyScript.Visible = true;
            }
            else
            {
                this.pnlRefreshScript.Visible = true;
                this.pnlEmptyScript.Visible = false;
            }

            // Close and update tree if query string parameter is on
            if (Request.QueryString["closeandupdate"] + "" == "1")
            {
                // A script expression fragment that appends "&closeandupdate=1"; this setting also
                // forces the refresh panel.
                this.closeAndUpdate = " + '&closeandupdate=1'";
                this.pnlRefreshScript.Visible = true;
                this.pnlEmptyScript.Visible = false;
            }

            // Prepare languages  dropdown

            if (Functions.UseMultilingualSupport())
            {
                DataSet ds = null;
                GeneralConnection manager = Functions.GetTreeProvider().Connection;
                string contentCultureCode = Functions.GetPreferredContentCultureCode();

                ListItem liFirst = null;
                string currentCulture = "";

                if (Request.QueryString["culture"] != null)
                {
                    currentCulture = Request.QueryString["culture"] + "";
                }

                // The named query's first table fills the dropdown, with CultureCode as value and
                // CultureDisplayName as text.
                ds = manager.ExecuteQuery("cms.culture.selectbypath", null, "", " CultureDisplayName ");

                this.lstCultures.DataSource = ds.Tables[0];
                this.lstCultures.DataValueField = "CultureCode";
                this.lstCultures.DataTextField = "CultureDisplayName";

                this.lstCultures.DataBind();

                this.lstCultures.Attributes.Add("onchange", "javascript:ChangeCulture();");

                // Selects the item that matches the culture query value, ignoring case and
                // surrounding spaces.
                foreach (ListItem li in this.lstCultures.Items)
                {
                    liFirst = li;
                    if (liFirst.Value.ToLower().Trim() == currentCulture.ToLower().Trim())
                    {
                        this.lstCultures.SelectedValue = liFirst.Value;
                    }
                }

                this.lblCulture.Text = ResMan.GetString("ContentMenu.CultureLabel");
                this.lblCulture.Visible = true;

                try
                {
                    // The preferred content culture overrides the selection above. If that code is
                    // not in the list, the setter throws and the exception is ignored, so the
                    // query-string match stays.
                    this.lstCultures.SelectedValue = contentCultureCode;
                }
                catch (Exception)
                {
                }
            }
            else
            {
                // Hide the cultures dropdown
                this.lstCultures.Attributes.Add("style", "display:none");
                // The dropdown is hidden with CSS but still rendered.
                this.lblCulture.Visible = false;
            }

            this.ltlScript.Text = "<script language=\"JavaScript\">\r\n";
            this.ltlScript.Text = this.ltlScript.Text + " defaultMode = '" + EncodeScriptString(Request.QueryString["mode"]) + "';\r\n";
            this.ltlScript.Text = this.ltlScript.Text + " document.getElementById('viewmode').value = '" + EncodeScriptString(Request.QueryString["mode"]) + "'; ";
            this.ltlScript.Text = this.ltlScript.Text + "</script>\r\n";

        }

        private static string EncodeScriptString(string value)
        {
            if (value == null)
            {
                return "";
            }
            StringBuilder sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (Char.IsLetterOrDigit(c) || c == ' ' || c == '_' || c == '-' || c == '.')
                {
                    sb.Append(c);
                }
                else
                {
                    sb.Append("\\u" + ((int)c).ToString("x4"));
                }
            }
            return sb.ToString();
        }

        #endregion

        #region "Disable ViewState Methods"

        /// <summary>
        /// Wires Load here, before the page loads.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion
    }
}
