/*
 * Serves the form that creates or edits a menu item node. Each item points at exactly one target:
 * a page template (with title, keywords and description), a URL or a JavaScript snippet. Page_Load
 * checks read rights and fills the labels and the type drop-down on the first request. It also
 * stores the action and ID path in view state and, when editing, loads the node and shows the
 * panel of the first non-blank target. drpMenuItemType_SelectedIndexChanged swaps panels.
 * btnOK_Click validates the form, blanks every target field, writes only the chosen one, saves,
 * refreshes the page-info cache and emits a header-frame script.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.ComponentModel;
using System.Xml.Serialization;

using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class MenuItem_Edit : System.Web.UI.Page
	{
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblMenuItemID;
        protected System.Web.UI.WebControls.Label lblMenuItemCaption;
        protected System.Web.UI.WebControls.Label lblMenuItemURL;
        protected System.Web.UI.WebControls.Label lblMenuItemJavaScript;
        protected System.Web.UI.WebControls.Label lblMenuItemOrder;
        protected System.Web.UI.WebControls.Button btnOK;
        protected Label lblMenuItemIDValue;
        protected TextBox txtMenuItemCaption;
        protected TextBox txtMenuItemURL;
        protected TextBox txtMenuItemJavaScript;
        protected TextBox txtMenuItemOrder;
        protected Literal ltlScript;
        protected Label lblPageTemplate;
        protected Label lblPageTitle;
        protected TextBox txtPageTemplate;
        protected TextBox txtPageTitle;
        protected TextBox txtPageKeywords;
        protected Label lblPageKeywords;
        protected Label lblMenuItemType;
        protected Panel pnlPageTemplate;
        protected Panel pnlPageURL;
        protected Panel pnlJavaScript;
        protected DropDownList drpMenuItemType;
        protected Literal ltlSelectTemplate;
        protected Label lblShowInSiteMap;
        protected CheckBox chkShowInSiteMap;
        protected Label lblPageDescription;
        protected TextBox txtPageDescription;
        private object designerPlaceholderDeclaration;

        #region "Web Form Designer generated code"

		/// <summary>
		/// SelectedIndexChanged is raised on a postback whose drop-down selection differs from the
		/// one held in view state, before the OK click handler runs.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			base.Load += new System.EventHandler(Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.drpMenuItemType.SelectedIndexChanged += new System.EventHandler(this.drpMenuItemType_SelectedIndexChanged);

		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
            // Only read rights are checked here, for both insert and edit; the create or modify
            // check waits until submit. Either the node permission or the module-wide permission
            // is enough, and the single bar evaluates both.
            if (!(Functions.IsAuthorizedPerNode("" + Request.QueryString["idpath"], TreePathTypeEnum.Explicit, NodePermissionsEnum.Read) |
                Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
            {
                Functions.RedirectToAccessDenied("" + Request.QueryString["idpath"], "Read");
                return;
            }

            lblError.Text = "";
            ltlScript.Text = "";
            lblInfo.Text = "";

			if (!this.Page.IsPostBack)
			{
                ViewState["action"] = Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim("" + Request.QueryString["action"]));
                ViewState["IDPath"] = "" + Request.QueryString["idpath"];

                lblHeader.Text = ResMan.GetString("MenuItem_Edit.Header");
                lblMenuItemCaption.Text = ResMan.GetString("MenuItem_Edit.MenuItemCaption");
                lblMenuItemURL.Text = ResMan.GetString("MenuItem_Edit.MenuItemURL");
                lblMenuItemJavaScript.Text = ResMan.GetString("MenuItem_Edit.MenuItemJavaScript");
                lblMenuItemOrder.Text = ResMan.GetString("MenuItem_Edit.MenuItemOrder");
                lblMenuItemID.Text = ResMan.GetString("MenuItem_Edit.MenuItemID");
                btnOK.Text = ResMan.GetString("MenuItem_Edit.OK");
                // The values pagetemplate, pageurl and javascript are the keys that every switch
                // on this page compares against after lower-casing.
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UsePageTemplate"), "pagetemplate"));
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UsePageURL"), "pageurl"));
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UseJavaScript"), "javascript"));

                lblPageTemplate.Text = ResMan.GetString("MenuItem_Edit.PageTemplate");
                lblPageTitle.Text = ResMan.GetString("MenuItem_Edit.PageTitle");
                lblPageKeywords.Text = ResMan.GetString("MenuItem_Edit.PageKeywords");
                lblPageDescription.Text = ResMan.GetString("MenuItem_Edit.PageDescription");
                lblMenuItemType.Text = ResMan.GetString("MenuItem_Edit.MenuItemType");
                lblShowInSiteMap.Text = ResMan.GetString("MenuItem_Edit.ShowInSiteMap");
                // Builds a button that opens SelectTemplateListing.aspx in a pop-up window. It
                // passes the client IDs of txtPageTemplate and lblPageTemplate as ControlIDHid and
                // ControlIDTxt, so it must run after those controls have their final IDs.
                ltlSelectTemplate.Text = @"<input type=""button"" class=""FormButton"" onclick=""window.open('SelectTemplateListing.aspx?ControlIDHid=" + txtPageTemplate.ClientID + "&ControlIDTxt=" + lblPageTemplate.ClientID + @"', '_blank', 'height=400,width=600,left=50,top=50,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');"" value=""" + ResMan.GetString("MenuItem_Edit.SelectTemplate") + @""">";

                // All three panels start hidden, and at most one is shown below. None is visible
                // when an edited node has no target set or no node is found.
                HideAllPanels();

                if ((Convert.ToString(ViewState["action"]) == "edit"))
                {
                    TreeProvider tree = null;
                    TreeNode node = null;

                    tree = Functions.GetTreeProvider();
                    node = tree.SelectSingleNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit);

                    if (node != null)
                    {
                        // Convert.ToString turns DBNull into an empty string, so empty columns
                        // show as blank boxes.
                        lblMenuItemIDValue.Text = "" + Convert.ToString(node.GetValue("MenuItemID"));
                        txtMenuItemCaption.Text = "" + Convert.ToString(node.GetValue("MenuItemCaption"));
                        txtMenuItemURL.Text = "" + Convert.ToString(node.GetValue("MenuItemURL"));
                        txtMenuItemJavaScript.Text = "" + Convert.ToString(node.GetValue("MenuItemJavaScript"));
                        txtMenuItemOrder.Text = "" + Convert.ToString(node.GetValue("MenuItemOrder"));
                        txtPageTitle.Text = "" + Convert.ToString(node.GetValue("MenuItemPageTitle"));
                        txtPageTemplate.Text = "" + Convert.ToString(node.GetValue("MenuItemPageTemplate"));
                        txtPageKeywords.Text = "" + Convert.ToString(node.GetValue("MenuItemPageKeyWords"));
                        txtPageDescription.Text = "" + Convert.ToString(node.GetValue("MenuItemPageDescription"));

                        // Display proper panel
                        if ((node.GetValue("MenuItemPageTemplate") != DBNull.Value) && ("" + Microsoft.VisualBasic.Strings.Trim(Convert.ToString(node.GetValue("MenuItemPageTemplate"))) != ""))
                        {
                            // The checks run in a fixed order, template before URL before
                            // JavaScript, and the first field that is non-blank after trimming
                            // picks the type. For example, a node whose template holds only spaces
                            // but whose URL is set opens on the URL panel.
                            drpMenuItemType.SelectedValue = "pagetemplate";
                            pnlPageTemplate.Visible = true;
                        }
                        else if ((node.GetValue("MenuItemURL") != DBNull.Value) && ("" + Microsoft.VisualBasic.Strings.Trim(Convert.ToString(node.GetValue("MenuItemURL"))) != ""))
                        {
                            drpMenuItemType.SelectedValue = "pageurl";
                            pnlPageURL.Visible = true;
                        }
                        else if ((node.GetValue("MenuItemJavaScript") != DBNull.Value) && ("" + Microsoft.VisualBasic.Strings.Trim(Convert.ToString(node.GetValue("MenuItemJavaScript"))) != ""))
                        {
                            drpMenuItemType.SelectedValue = "javascript";
                            pnlJavaScript.Visible = true;
                        }

                        this.chkShowInSiteMap.Checked = Convert.ToBoolean(node.GetValue("MenuItemShowInSiteMap"));
                    }
                }
                else
                {
                    // New items start with order 0 and the template type, which is the first
                    // drop-down entry.
                    lblMenuItemIDValue.Text = ResMan.GetString("MenuItem_Edit.MenutItemIDNoValue");
                    txtMenuItemOrder.Text = "0";
                    drpMenuItemType.SelectedValue = "pagetemplate";
                    pnlPageTemplate.Visible = true;
                }
			}
		}

		/// <summary>
		/// An insert needs class-level create rights on CMS.MenuItem. Any other stored action is
		/// treated as a modify of the node at the stored ID path.
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e)
		{
            // Redirect to access denied if not authorized
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                if (!(Functions.IsAuthorizedPerClass("CMS.MenuItem", "Create") |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Create")))
                {
                    Functions.RedirectToAccessDenied(Convert.ToString(ViewState["IDPath"]), "Create");
                    return;
                }
            }
            else
            {
                if (!(Functions.IsAuthorizedPerNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify) |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Modify")))
                {
                    Functions.RedirectToAccessDenied(Convert.ToString(ViewState["IDPath"]), "Modify");
                    return;
                }
            }
            
			// Errors are appended rather than returned one at a time, so one submit reports every
			// problem. For example, a blank caption with order abc produces both messages, each
			// followed by a space.
			string strErrMsg = null;

			if ("" + this.txtMenuItemCaption.Text.Trim() == "")
			{
                strErrMsg = ResMan.GetString("MenuItem_Edit.ErrorEmptyMenuItemCaption") + " ";
			}

			int menuItemOrder;
			// TryParse accepts surrounding whitespace and a leading sign but rejects text outside
			// the int range. So 3000000000 is reported as not a number.
			if (int.TryParse(this.txtMenuItemOrder.Text, out menuItemOrder) == false)
			{
                strErrMsg = strErrMsg + ResMan.GetString("MenuItem_Edit.ErrorItemOrderNotNumber") + " ";
			}
            
            // Check match with selected option
            switch (drpMenuItemType.SelectedValue.ToLower())
            {
                // Only the field that belongs to the selected type is required. The other two may
                // still hold text, which is discarded when saving.
                case "pagetemplate":
                    if ("" + this.txtPageTemplate.Text.Trim() == "")
                    {
                        strErrMsg = strErrMsg + ResMan.GetString("MenuItem_Edit.ErrorPageTemplateEmpty");
                    }
                    break;

                // URL
                case "pageurl":
                    if ("" + this.txtMenuItemURL.Text.Trim() == "")
                    {
                        strErrMsg = strErrMsg + ResMan.GetString("MenuItem_Edit.ErrorPageURLEmpty");
                    }
                    break;

                // JavaScript
                case "javascript":
                    if ("" + this.txtMenuItemJavaScript.Text.Trim() == "")
                    {
                        strErrMsg = strErrMsg + ResMan.GetString("MenuItem_Edit.ErrorJavaScriptEmpty");
                    }
                    break;
            }
            
            // Prefixing an empty string makes a null message count as empty, so the save goes
            // ahead only when no check appended text.
            if ("" + strErrMsg != "")
			{
				lblError.Text = strErrMsg;
				return;
			}
        
            TreeProvider tree = null;
            TreeNode node = null;
            int cmsCachePageInfoMinutes = 0;
            // A non-empty defaultCultureIDPath, when multilingual support is on, makes this item
            // copy its alias from that document. It also suppresses the header-frame refresh
            // below.
            string defaultCultureIDPath = "" + Request.QueryString["defaultCultureIDPath"];

            tree = Functions.GetTreeProvider();

            tree.Connection.DataConnection.Open();
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                node = new TreeNode("cms.menuitem", tree);
            }
            else
            {
                node = tree.SelectSingleNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit);
            }

            // Multilanguage support - set NodeAlias, same with default culture version
            if (Functions.UseMultilingualSupport() & ("" + defaultCultureIDPath != ""))
            {
                // The item takes the NodeAlias of the document at defaultCultureIDPath, so both
                // language versions share one alias.
                TreeNode defaultCultureNode = tree.SelectSingleNode(defaultCultureIDPath, TreePathTypeEnum.Explicit);
                node.SetValue("NodeAlias", Convert.ToString(defaultCultureNode.GetValue("NodeAlias")));
            }

            // The caption is also stored as the node name. int.Parse cannot fail here, because
            // TryParse has already succeeded on the same text.
            node.SetValue("NodeName", this.txtMenuItemCaption.Text);
            node.SetValue("MenuItemCaption", this.txtMenuItemCaption.Text);
            node.SetValue("MenuItemOrder", int.Parse(this.txtMenuItemOrder.Text));
            node.SetValue("MenuItemShowInSiteMap", this.chkShowInSiteMap.Checked);

            // Reset original values
            node.SetValue("MenuItemURL", "");
            // Every target field, including the template's title, keywords and description, is
            // blanked first, and the switch below then fills only the chosen one. This leaves a
            // single non-blank target, which is what Page_Load relies on when it picks the panel
            // to show.
            node.SetValue("MenuItemJavaScript", "");
            node.SetValue("MenuItemPageTemplate", "");
            node.SetValue("MenuItemPageTitle", "");
            node.SetValue("MenuItemPageKeyWords", "");
            node.SetValue("MenuItemPageDescription", "");

            // Set according User choice            
            switch (drpMenuItemType.SelectedValue.ToLower())
            {
                // Page template
                case "pagetemplate":
                    // Values are trimmed before saving. Title, keywords and description are stored
                    // only for template items.
                    node.SetValue("MenuItemPageTemplate", this.txtPageTemplate.Text.Trim());
                    node.SetValue("MenuItemPageTitle", this.txtPageTitle.Text.Trim());
                    node.SetValue("MenuItemPageKeyWords", this.txtPageKeywords.Text.Trim());
                    node.SetValue("MenuItemPageDescription", this.txtPageDescription.Text.Trim());
                    break;

                // URL
                case "pageurl":
                    node.SetValue("MenuItemURL", this.txtMenuItemURL.Text.Trim());
                    break;

                // JavaScript
                case "javascript":
                    node.SetValue("MenuItemJavaScript", this.txtMenuItemJavaScript.Text.Trim());
                    break;
            }

            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                // After Insert, the node carries its MenuItemID, which is shown in the ID label
                // straight away.
                node.Insert(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit);
                lblMenuItemIDValue.Text = "" + Convert.ToString(node.GetValue("MenuItemID"));
            }
            else
            {
                node.Update();
            }
                     
            tree.Connection.DataConnection.Close();

            // Update minute cache
            if (ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"] != null)
            {
                // When CMSCachePageInfoMinutes is set, the saved row is stored in the application
                // cache with an absolute expiry. The key is cmspageinfo_ plus the lower-cased
                // alias path, and Insert replaces any existing entry for that path. For example, a
                // setting of 10 and alias /Home gives key cmspageinfo_/home, valid for ten
                // minutes. int.Parse throws if the setting is not an integer.
                cmsCachePageInfoMinutes = int.Parse(ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"]);
                HttpContext.Current.Cache.Insert(
                    "cmspageinfo_" + Microsoft.VisualBasic.Strings.LCase("" + Convert.ToString(node.GetValue("aliaspath"))),
                    node.DataRow,
                    null,
                    DateTime.Now.AddMinutes(cmsCachePageInfoMinutes),
                    System.Web.Caching.Cache.NoSlidingExpiration
                );
            }

            // EnsureFriendlyURL runs for both inserts and updates, after the connection is closed.
            Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")));

            // Info lable
            this.lblInfo.Text = ResMan.GetString("MenuItem_Edit.ChangesSaved");

            // Ensure language version
            ltlScript.Text = "<script language=\"javascript\">";
            // When an alias was copied from the default-culture document, the script block stays
            // empty and the tree frame is not refreshed. Otherwise, inserts call
            // RefreshAfterInsert and edits call ReloadSelectedNode.
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                if (!(Functions.UseMultilingualSupport() & ("" + defaultCultureIDPath != "")))
                {
                    ltlScript.Text +=
                        " parent.frames['header'].RefreshAfterInsert('" + EscapeScriptString(Convert.ToString(node.GetValue("idpath"))) + "', '" + EscapeScriptString(Convert.ToString(ViewState["IDPath"])) + "'); ";
                }
            }
            else if (!(Functions.UseMultilingualSupport() & ("" + defaultCultureIDPath != "")))
            {
                ltlScript.Text +=
                    " parent.frames['header'].ReloadSelectedNode(); ";
            }
            ltlScript.Text += @"</script>";

            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                // Switching to edit with the new node's ID path makes the next OK click update
                // this item instead of inserting another one.
                ViewState["action"] = "edit";
                ViewState["IDPath"] = node.GetValue("IDPath");
            }
        }

        private static string EscapeScriptString(string value)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (char c in "" + value)
            {
                if (char.IsLetterOrDigit(c) || c == '/' || c == '-' || c == '_' || c == '.' || c == ' ')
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

        /// <summary>
        /// Called before any panel is shown, so at most one of the three panels is visible.
        /// </summary>
        private void HideAllPanels()
        {
            pnlJavaScript.Visible = false;
            pnlPageTemplate.Visible = false;
            pnlPageURL.Visible = false;
        }

        /// <summary>
        /// This only changes which panel is visible. The hidden boxes keep their text until save,
        /// where btnOK_Click ignores everything but the chosen type.
        /// </summary>
        private void drpMenuItemType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Hide all panels first
            HideAllPanels();

            // Display proper
            switch (drpMenuItemType.SelectedValue.ToLower())
            {
                case "pagetemplate":
                    pnlPageTemplate.Visible = true;
                    break;
                case "pageurl":
                    pnlPageURL.Visible = true;
                    break;
                case "javascript":
                    pnlJavaScript.Visible = true;
                    break;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
