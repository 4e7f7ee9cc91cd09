/*
 * Builds the three toolbar menus of the content desk and the inline script that drives the
 * surrounding frames. Page_Load rebuilds every menu item on each request. Two configuration values
 * decide whether the lock and relationships items are added. The ExpandMode query value picks
 * which view-mode tab starts highlighted. When multilingual support is on, a culture dropdown is
 * bound to the culture list, its selection comes from the expanded node's alias path, and the
 * chosen code is stored in a cookie. The emitted script selects a header tab, loads the tree frame
 * and sets the client-side default mode, passing every query-string value through
 * EscapeScriptString first.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Microsoft.VisualBasic;

using Kentico.CMS.skmMenuControl;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;

using MenuItem = Kentico.CMS.skmMenuControl.MenuItem;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Code-behind page whose markup holds three menus, a culture dropdown with its label, and
    /// literals for the generated script and style.
    /// </summary>
    public class Menu : Page
    {
        /// <summary>
        /// Menu1 holds the document actions (new, delete, copy, cut, paste), each calling a
        /// client-side JavaScript function.
        /// </summary>
        protected Kentico.CMS.skmMenuControl.Menu Menu1;
        /// <summary>
        /// Menu2 holds the view-mode tabs, each calling ChooseMode with a mode name; its item order
        /// matters because HighlightedItemIndexByDefault selects a tab by position.
        /// </summary>
        protected Kentico.CMS.skmMenuControl.Menu Menu2;
        /// <summary>
        /// Menu3 holds only the search item.
        /// </summary>
        protected Kentico.CMS.skmMenuControl.Menu Menu3;
        protected Literal ltlDeleteScript;
        protected DropDownList lstCultures;
        protected Label lblCulture;
        protected Literal ltlScript;
        protected Literal ltlStyle;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Receives the raw "style" query value in Page_Load, or "" when that value is absent.
        /// </summary>
        protected string mViewStyle = "";

        /// <summary>
        /// Initializes the Menu control.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);

        }

        /// <summary>
        /// Handles the PageInit event of the Menu control.
        /// </summary>
        private void Page_Init(object sender, System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();

        }


        /// <summary>
        /// PageLoad, setup all the editing environment
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Top Menu
            MenuItem item = null;

            // Clear first so that, on every request, the menu holds only the items added below.
            Menu1.Items.Clear();

            // New Document
            item = new MenuItem();
            // Every item is built the same way: the image doubles as the hover image so the icon
            // does not change on hover, the tooltip doubles as the alt text, and the caption is
            // put on a new line under the icon with a leading "<br>".
            item.Image = "../Design/Buttons/new.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.New");
            item.JavascriptCommand = "NewItem();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconNew");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu1.Items.Add(item);

            // Delete Document
            item = new MenuItem();
            item.Image = "../Design/Buttons/delete.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Delete");
            item.JavascriptCommand = "Delete();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconDelete");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu1.Items.Add(item);

            // Copy
            item = new MenuItem();
            item.Image = "../Design/Buttons/copy.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Copy");
            item.JavascriptCommand = "CopyToClipBoard();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconCopy");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu1.Items.Add(item);

            // Cut
            item = new MenuItem();
            item.Image = "../Design/Buttons/cut.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Cut");
            item.JavascriptCommand = "CutToClipBoard();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconCut");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu1.Items.Add(item);

            // Paste
            item = new MenuItem();
            item.Image = "../Design/Buttons/paste.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Paste");
            item.JavascriptCommand = "Paste();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconPaste");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu1.Items.Add(item);

            // All three menus share the same pointer cursor, horizontal layout and "ContentMenu"
            // CSS class.
            Menu1.Cursor = MouseCursor.Pointer;
            Menu1.Layout = MenuLayout.Horizontal;
            Menu1.CssClass = "ContentMenu";

            // Second Menu
            Menu2.Items.Clear();

            // Document View
            item = new MenuItem();
            item.Image = "../Design/Buttons/view.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Browse");
            item.JavascriptCommand = "ChooseMode('view');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconBrowse");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Document Edit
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

            // Document Listing
            item = new MenuItem();
            item.Image = "../Design/Buttons/listing.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Listing");
            item.JavascriptCommand = "ChooseMode('listing');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconListing");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            // Document Properties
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

            // Only the exact, case-sensitive string "false" drops the lock item; a missing key
            // (null) or "False" still adds it.
            if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] != "false")
            {
                // Document Lock
                item = new MenuItem();
                item.Image = "../Design/Buttons/lock.gif";
                item.MouseOverImage = item.Image;
                item.ID = "";
                item.ToolTip = ResMan.GetString("ContentMenu.Lock");
                item.JavascriptCommand = "ChooseMode('lock');";
                item.ImageAltText = item.ToolTip;
                item.Text = "<br>" + ResMan.GetString("ContentMenu.IconLock");
                item.MouseOverCssClass = "MenuItemOver";
                item.CssClass = "MenuItemTD";
                Menu2.Items.Add(item);
            }

            // Document History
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

            // Document Publish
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

            // Document Permissions
            item = new MenuItem();
            item.Image = "../Design/Buttons/permissions.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Permissions");
            item.JavascriptCommand = "ChooseMode('permissions');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconPermissions");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

           // Unlike the lock check above, this value is lowercased and trimmed first, so " False "
           // also drops the relationships item.
           if (Functions.GetConfigValue("CMSEnableRelationships").ToLower().Trim() != "false")
           {
                // Document Relationships
                item = new MenuItem();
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

            // Document Products
            item = new MenuItem();
            item.Image = "../Design/Buttons/products.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Products");
            item.JavascriptCommand = "ChooseMode('products');";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconProducts");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu2.Items.Add(item);

            Menu2.Cursor = MouseCursor.Pointer;
            Menu2.Layout = MenuLayout.Horizontal;
            Menu2.CssClass = "ContentMenu";

            // Tab 0 (view) is the default, and any ExpandMode value not matched below, such as
            // "listing" or "history", leaves it unchanged.
            Menu2.HighlightedItemIndexByDefault = 0;

            // Check for URL ExpandMode parameters, if exists highlight appropriate tab
            if ((Request.QueryString["ExpandMode"] != null) && (Request.QueryString["ExpandMode"] != ""))
            {
                // Lowercasing and trimming lets "Edit " match "edit". Each index is a position in
                // Menu2.Items as built above, counting the lock item: view 0, edit 1, properties
                // 3, lock 4, publish 6.
                switch (Request.QueryString["ExpandMode"].ToLower().Trim())
                {
                    case "view":
                        Menu2.HighlightedItemIndexByDefault = 0;
                        break;

                    case "edit":
                        Menu2.HighlightedItemIndexByDefault = 1;
                        break;

                    case "properties":
                        Menu2.HighlightedItemIndexByDefault = 3;
                        break;
                        
                    case "lock":
                        Menu2.HighlightedItemIndexByDefault = 4;
                        break;
                        
                    case "publish":
                        Menu2.HighlightedItemIndexByDefault = 6;
                        break;
                }
            }

            // Third Menu
            Menu3.Items.Clear();

            // Search
            item = new MenuItem();
            item.Image = "../Design/Buttons/search.gif";
            item.MouseOverImage = item.Image;
            item.ToolTip = ResMan.GetString("ContentMenu.Search");
            item.JavascriptCommand = "Search();";
            item.ImageAltText = item.ToolTip;
            item.Text = "<br>" + ResMan.GetString("ContentMenu.IconSearch");
            item.MouseOverCssClass = "MenuItemOver";
            item.CssClass = "MenuItemTD";
            Menu3.Items.Add(item);

            Menu3.Cursor = MouseCursor.Pointer;
            Menu3.Layout = MenuLayout.Horizontal;
            Menu3.CssClass = "ContentMenu";
            
            /* Cultures Dropdown */
            // Only can use this multilingual sensitive construct when multilingual support is enabled
            if (Functions.UseMultilingualSupport())
            {
                // This block runs only when multilingual support is on; it binds the culture list
                // and works out which culture to preselect.
                DataSet dsCultures = null;
                TreeProvider tree = Functions.GetTreeProvider();
                GeneralConnection conn = tree.Connection;
                string siteCulture = Functions.GetPreferredContentCultureCode();

                ListItem cultureItem = null;

                string currentCultureCode = null;

                // Request.QueryString lookups ignore case, so this reads the same value as
                // "ExpandIDPath" below; a missing or blank value falls back to the default
                // culture.
                if ((Request.QueryString["expandidpath"] != null) && (Request.QueryString["expandidpath"].Trim() != ""))
                {
                    TreeNode treeNode = tree.SelectSingleNode(Request.QueryString["expandidpath"], TreePathTypeEnum.IDPath);

                    // The culture is taken from the first segment of the node's alias path:
                    // "/en-us/news" splits into "", "en-us", "news", and index 1 gives "en-us". If
                    // no node matches the ID path, the default culture is used instead.
                    currentCultureCode = (treeNode != null) ? System.Convert.ToString(treeNode.GetValue("AliasPath")).Split('/')[1] : Functions.GetDefaultCulture();
                }
                else
                {
                    currentCultureCode = Functions.GetDefaultCulture();
                }

                dsCultures = conn.ExecuteQuery("cms.culture.selectbypath", null, "", " CultureDisplayName ");

                // Each list item shows CultureDisplayName and carries CultureCode as its value,
                // which is the value compared against currentCultureCode below.
                lstCultures.DataSource = dsCultures.Tables[0];
                lstCultures.DataValueField = "CultureCode";
                lstCultures.DataTextField = "CultureDisplayName";
                lstCultures.DataBind();

                // Changing the selection calls the client-side ChangeCulture function.
                lstCultures.Attributes.Add("onchange", "javascript:ChangeCulture();");
                               
                // Loop through cultures select current document version
                foreach (ListItem cultureTemp in lstCultures.Items)
                {
                    cultureItem = cultureTemp;
                    // The comparison ignores case and surrounding spaces. If no culture matches,
                    // nothing is selected explicitly and no cookie is written.
                    if (cultureItem.Value.ToLower().Trim() == currentCultureCode.ToLower().Trim())
                    {
                        lstCultures.SelectedValue = cultureItem.Value;

                        // Stores the matched culture code in the CMSPreferredCulture cookie for
                        // the whole site (path "/"), expiring five years from now.
                        HttpCookie cookie = new HttpCookie("CMSPreferredCulture");
                        cookie.Value = cultureItem.Value;
                        cookie.Path = "/";
                        cookie.Expires = DateAndTime.Now.AddYears(5);
                        HttpContext.Current.Response.Cookies.Add(cookie);
                    }
                }

                // Set Label
                lblCulture.Text = ResMan.GetString("ContentMenu.CultureLabel");
                lblCulture.Visible = true;                                            
            }
            else
            {
                // Hide cultures selector if multilingual support is disabled
                lstCultures.Attributes.Add("style", "display:none");
                // The dropdown is still rendered but hidden with CSS, whereas setting Visible to
                // false leaves the label out of the output entirely.
                lblCulture.Visible = false;
            }

            // Concatenating with "" turns a missing query value (null) into "", so the check below
            // treats absent and empty the same way and falls back to the root path "/".
            string expandIDPath = string.Concat("", Request.QueryString["ExpandIDPath"], "");
            if (string.Concat(expandIDPath, "") == "")
            {
                expandIDPath = "/";
            }

            // Set the navigateFrame to the proper URL
            ltlScript.Text = "<script language=\"JavaScript\">\r\n";
            if ((Request.QueryString["ExpandMode"] != null) && (Request.QueryString["ExpandMode"].Trim() != ""))
            {
                if (!IsPostBack)
                {
                    // On first load only, and only if the header frame defines selTabControlItem,
                    // the script selects header tab 2 when CMSUseSiteModule is "true"
                    // (case-insensitive) and tab 1 otherwise.
                    ltlScript.Text += " if ( top.frames['header'].selTabControlItem ) {\r\n";
                    if ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] != null) && (ConfigurationSettings.AppSettings["CMSUseSiteModule"].ToLower() == "true"))
                    {
                        ltlScript.Text += "     top.frames['header'].selTabControlItem(2);\r\n";
                    }
                    else
                    {
                        ltlScript.Text += "     top.frames['header'].selTabControlItem(1);\r\n";
                    }
                    ltlScript.Text += " }\r\n";
                }
                // Copies the ExpandMode value into the page's "viewmode" element.
                ltlScript.Text += " document.getElementById('viewmode').value = '" + EscapeScriptString(Request.QueryString["ExpandMode"]) + "';\r\n";
            }
            // The tree frame is always reloaded with the expanded ID path, escaped so the path
            // cannot end the quoted string.
            ltlScript.Text += " parent.frames['tree'].location.href='tree.aspx?ExpandIDPath=" + EscapeScriptString(expandIDPath) + "'; \r\n";
            // This line runs even without ExpandMode; EscapeScriptString turns null into "", so
            // the script sets defaultMode = ''.
            ltlScript.Text += " defaultMode = '" + EscapeScriptString(Request.QueryString["ExpandMode"]) + "';\r\n";
            ltlScript.Text += "</script>\r\n";

            // Concatenating with "" turns a missing "style" value into "" instead of null.
            mViewStyle = string.Concat("", Request.QueryString["style"]);
            
         }

        /// <summary>
        /// Escapes a value for use inside a quoted JavaScript string in an inline script block.
        /// </summary>
        private static string EscapeScriptString(string value)
        {
            // A null input returns "", so callers can pass query values directly.
            if (value == null)
            {
                return "";
            }
            // The capacity is set to the input length, the size of the result when nothing needs
            // escaping.
            System.Text.StringBuilder sb = new System.Text.StringBuilder(value.Length);
            foreach (char c in value)
            {
                // Backslash, both quote marks, <, >, &, control characters below space, and the
                // two Unicode line and paragraph separators are escaped, so the value cannot end
                // the quoted JavaScript string, close the script element, or break the line.
                if ((c == '\\') || (c == '\'') || (c == '"') || (c == '<') || (c == '>') || (c == '&') || (c < ' ') || (c == '\u2028') || (c == '\u2029'))
                {
                    sb.AppendFormat("\\u{0:x4}", (int)c);
                }
                else
                {
                    // All other characters are copied unchanged.
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Handles the PageInit event of the Menu control.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // Load handler registration happens in InitializeComponent before the base
            // initialization runs.
            base.OnInit(e);
        }
    }
}
