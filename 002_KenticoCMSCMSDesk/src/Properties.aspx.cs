/*
 * Shows a content node's properties and lets an editor change its alias and URL path. Page_Load
 * stores any requested culture in the session and sets the labels. On the first request it
 * resolves the node, switching to its culture version when multilingual support is on, and checks
 * Read permission. It then shows the node data read-only or editable depending on Modify
 * permission and node type. btnOK_Click resolves the node again, checks Modify, then normalizes
 * and validates the alias and URL path, including a uniqueness query. It then saves, drops the
 * cached entry for the old URL path, updates friendly URLs and can tell a parent frame to reload.
 * GetCacheMinutes supplies the cache setting that decides whether the cached entry is removed.
 */
namespace Kentico.CMS.CMSDesk {
	using Kentico.CMS.TreeEngine;
	using Microsoft.VisualBasic;
	using System;
	using System.ComponentModel;
	using System.Configuration;
	using System.Data;
	using System.Diagnostics;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

	/// <summary>
	///		Summary description for Properties.
	/// </summary>
	public class Properties : System.Web.UI.Page {
		protected Label lblHeader;
		protected Label lblNodeName;
		protected Label lblNodeType;
		protected Label lblNodeTypeValue;
		protected Label lblLastModified;
		protected Label lblLastModifiedValue;
		protected Label lblModifiedBy;
		protected Label lblModifiedByValue;
		protected Label lblNodeNameValue;
		protected Label lblNodeAlias;
		/// <summary>
		/// Holds the bolded "show advanced" caption.
		/// </summary>
		protected Literal ltlShowAdvanced;

		protected Label lblNodeIDPath;
		protected Label lblNodeAliasPath;
		protected Label lblNodeIDPathValue;
		protected Label lblNodeAliasPathValue;
		protected Label lblNodeNamePath;
		protected Label lblNodeNamePathValue;


		protected TextBox txtNodeAlias;
		protected Button btnOK;

		protected Label lblInfo;
		protected Label lblError;
		protected Label lblCreatedWhen;
		protected Label lblCreatedBy;
		protected Label lblCreatedWhenValue;
		protected Label lblCreatedByValue;
		private object designerPlaceholderDeclaration;

		protected Label lblUrlPath;
		protected TextBox txtUrlPath;

		protected Literal ltlScript;

		#region "Web Form Designer generated code"
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}

		private void Page_Init(object sender, System.EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}
		#endregion

        private void Page_Load(object sender, System.EventArgs e) {
			// Get parameters from query string
			string aliasPath = "" + Request.QueryString["idpath"] + "";
			string culture = "" + Request.QueryString["culture"] + "";
			
			// Runs on every request, postback included, so the session always holds the last
			// culture requested.
			if ("" + culture != "") {
				// Store the culture version into session
				this.Page.Session["CMSPreferredCulture"] = culture;
			}

			// Clear labels
			this.lblInfo.Text = "";
			this.lblError.Text = "";
			this.ltlScript.Text = "";

			// Initialize labels
			this.lblHeader.Text = ResMan.GetString("ContentProperties.Header");
			this.lblNodeName.Text = ResMan.GetString("ContentProperties.NodeName");
			this.lblNodeType.Text = ResMan.GetString("ContentProperties.NodeType");
			this.lblLastModified.Text = ResMan.GetString("ContentProperties.LastModified");
			this.lblModifiedBy.Text = ResMan.GetString("ContentProperties.ModifiedBy");
			this.lblNodeAlias.Text = ResMan.GetString("ContentProperties.NodeAlias");
			this.lblNodeIDPath.Text = ResMan.GetString("ContentProperties.NodeIDPath");
			this.lblNodeAliasPath.Text = ResMan.GetString("ContentProperties.NodeAliasPath");
			this.lblNodeNamePath.Text = ResMan.GetString("ContentProperties.NodeNamePath");
			this.lblCreatedBy.Text = ResMan.GetString("ContentProperties.CreatedBy");
			this.lblCreatedWhen.Text = ResMan.GetString("ContentProperties.CreatedWhen");
			this.ltlShowAdvanced.Text = "<b>" + ResMan.GetString("ContentProperties.ShowAdvanced") + "</b>";
			this.btnOK.Text = ResMan.GetString("ContentProperties.OK");

			this.lblUrlPath.Text = ResMan.GetString("ContentProperties.UrlPath");

            // Declared outside the branch but only assigned on the first request; postbacks do not
            // load the node here.
            TreeProvider tree = null;
            TreeNode node = null;
			
			if (!this.Page.IsPostBack) {
                // Get current node data
                tree = Functions.GetTreeProvider();
                node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Explicit);

                // Check if the culture version selected in the tree has already been created
                if (Functions.UseMultilingualSupport() && ("" + culture != "")) {
                    string cultureAlias = Convert.ToString(node.GetValue("AliasPath"));
                    node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(cultureAlias), TreePathTypeEnum.Single);
                    if (node == null) {
                        // A missing culture version sends the user to NewCultureVersion.aspx with
                        // the original id path, the alias path and the culture.
                        Response.Redirect("NewCultureVersion.aspx?idpath=" + aliasPath + "&aliaspath=" + cultureAlias + "&culture=" + culture);
                        return;
                    }
                    // aliasPath becomes the culture version's ID path for the permission checks.
                    aliasPath = Convert.ToString(node.GetValue("idpath"));
                }

                // Check permissions
                if (!Functions.IsAuthorizedPerResource("CMS.Content", "Read") && !Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)) {
                    Functions.RedirectToAccessDenied(aliasPath, "Read (properties.aspx)");
                    return;
                }

                // A user without Modify can still view the page, but both inputs become read-only
                // and OK is disabled.
                if (!Functions.IsAuthorizedPerResource("CMS.Content", "Modify") && !Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify)) {
                    // Disable modification
                    this.txtNodeAlias.ReadOnly = true;
                    this.txtUrlPath.ReadOnly = true;
                    this.btnOK.Enabled = false;
                }

                if (node != null) {
                    // Show data
                    this.lblNodeNameValue.Text = this.Server.HtmlEncode((string)(node.GetValue("NodeName"))).Replace("\\", "\\\\");
                    this.txtNodeAlias.Text = this.Server.HtmlEncode(Convert.ToString(node.GetValue("NodeAlias")));
                    this.txtUrlPath.Text = this.Server.HtmlEncode(Convert.ToString(node.GetValue("UrlPath")));
                    this.lblNodeTypeValue.Text = Convert.ToString(node.GetValue("ClassDisplayName"));
                    this.lblLastModifiedValue.Text = Convert.ToDateTime(node.GetValue("ModifiedWhen")).ToString();
                    this.lblModifiedByValue.Text = Convert.ToString(node.GetValue("FullName")) + " (" + Convert.ToString(node.GetValue("UserName")) + ")";
                    this.lblNodeIDPathValue.Text = Convert.ToString(node.GetValue("IDPath"));
                    this.lblNodeAliasPathValue.Text = this.Server.HtmlEncode(Convert.ToString(node.GetValue("AliasPath")));
                    this.lblNodeNamePathValue.Text = this.Server.HtmlEncode(Convert.ToString(node.GetValue("NamePath")));
                    this.lblCreatedWhenValue.Text = Convert.ToDateTime(node.GetValue("CreatedWhen")).ToString();
                    this.lblCreatedByValue.Text = Convert.ToString(node.GetValue("CreatorFullName")) + " (" + Convert.ToString(node.GetValue("CreatorUserName")) + ")";

                    // Editing is blocked when the node has no alias, or when multilingual support
                    // is on and the node's class is cms.culture, compared case-insensitively.
                    if ((Convert.ToString(node.GetValue("NodeAlias")) == "") || (Functions.UseMultilingualSupport() && (node.ClassName.ToLower() == "cms.culture"))) {
                        //disable modification in case of empty NodeAlias
                        this.btnOK.Enabled = false;
                        this.txtNodeAlias.ReadOnly = true;
                        this.txtUrlPath.ReadOnly = true;
                    }
                }
            }
		}

		/// <summary>
		/// Validates and saves the alias and URL path, then refreshes the displayed values and
		/// optionally emits a script that reloads the parent frame.
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e) {
			// Variable declarations
			string alias = null;
			TreeProvider tree = Functions.GetTreeProvider();
            TreeNode node = null;
			string origAliasPath = null;
			string culture = "" + Request.QueryString["culture"];
			string urlPath = null;
			string origURLPath = null;
			string strError = "";
			// Reads "IDPath"; the same parameter is read as "idpath" in Page_Load, since query
			// string keys match case-insensitively.
			string aliasPath = "" + Request.QueryString["IDPath"];

			// Get current node data
            node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Explicit);
            // Check if the culture version selected in the tree has already been created
            if (Functions.UseMultilingualSupport() && ("" + culture != "")) {
                string cultureAlias = Convert.ToString(node.GetValue("AliasPath"));
                node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(cultureAlias), TreePathTypeEnum.Single);
                // aliasPath changes only when the culture version exists; unlike Page_Load there
                // is no redirect here.
                if (node != null) {
                    aliasPath = Convert.ToString(node.GetValue("IDPath"));
                }
            }

			// Check permissions for modify
			if (!Functions.IsAuthorizedPerResource("CMS.Content", "Modify") && !Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify)) {
				Functions.RedirectToAccessDenied(aliasPath, "Modify (properties.aspx)");
				return;
			}

			// The entered alias and URL path go through the node's CheckAliasValue and
			// CheckUrlPath; their results are what gets validated and saved.
			alias = node.CheckAliasValue(this.txtNodeAlias.Text.Trim());
			urlPath = node.CheckUrlPath(this.txtUrlPath.Text.Trim());

			// Check empty value
			if ("" + alias == "") {
				// Errors are joined with a leading space into strError and shown together.
				strError = strError + " " + ResMan.GetString("ContentProperties.ErrorNoAliasEntered");
			}

			// URL path rules apply only when a path was given and the alias passed.
			if (("" + urlPath != "") & ("" + strError == "")) {
				if (!urlPath.StartsWith(Convert.ToString('/'))) {
					strError = strError + " " + ResMan.GetString("ContentProperties.ErrorUrlPathMustStartWithSlash");
				}

				// When CMSFriendlyURLStyle is set, the URL path must not end with it, ignoring
				// case, e.g. a setting of ".aspx" rejects "/about.aspx".
				if (ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"] != null && ("" + ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"]) != "") {
					if (urlPath.ToLower().EndsWith(ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].ToLower())) {
						strError = strError + " " + ResMan.GetString("ContentProperties.ErrorUrlPathMustNotContainExtension");
					}
				}

				if ("" + strError == "") {
					// URLPath should be unique
					DataSet ds = tree.SelectNodes("/%", TreePathTypeEnum.Single, "", " (urlPath = '" + urlPath.Replace("'", "''") + "' or AliasPath = '" + urlPath.Replace("'", "''") + "')AND idpath <> '" + aliasPath.Replace("'", "''") + "' ");
					if (ds.Tables[0].Rows.Count > 0) {
						strError = strError + " " + ResMan.GetString("ContentProperties.ErrorUrlPathMustBeUnique");
					}
				}
			}

			// Show error message
			if ("" + strError != "") {
				this.lblError.Visible = true;
				this.lblError.Text = strError;
				return;
			}
			else {
				// Selects the culture version again before saving.
				if (Functions.UseMultilingualSupport() & ("" + culture != "")) {
                    string cultureAlias = Convert.ToString(node.GetValue("AliasPath"));
                    node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(cultureAlias), TreePathTypeEnum.Single);
				}

                if (node != null) {
					origAliasPath = Convert.ToString(node.GetValue("AliasPath"));
					origURLPath = Convert.ToString(node.GetValue("UrlPath"));

					// Keeps origURLPath non-null for the Trim and ToLower comparison below.
					if (origURLPath == null) origURLPath = "";

					// Save new values
					node.SetValue("NodeAlias", alias);
					node.SetValue("UrlPath", urlPath);
					// The new alias and URL path are written before the cache is cleared and
					// friendly URLs are updated.
					node.Update();

					if (urlPath == null) urlPath = "";
					// A changed URL path, compared case-insensitively, removes the cache entry for
					// the old one when caching is on, e.g. old "/Old" removes "customurl_/old".
					if ((urlPath.Trim().ToLower() != origURLPath.Trim().ToLower()) && (GetCacheMinutes() > 0)) {
						if (HttpContext.Current.Cache["customurl_" + origURLPath.Trim().ToLower()] != null) {
							HttpContext.Current.Cache.Remove("customurl_" + origURLPath.Trim().ToLower());
						}
					}

					// Receives both the stored alias path and the previous one, so friendly URLs
					// can follow the change.
					Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")), origAliasPath);
					// The inputs show the values read back from the node after the update, not
					// what the user typed.
					this.txtNodeAlias.Text = Convert.ToString(node.GetValue("NodeAlias"));
					this.txtUrlPath.Text = Convert.ToString(node.GetValue("UrlPath"));
					this.lblNodeAliasPathValue.Text = Convert.ToString(node.GetValue("aliaspath"));

					this.lblInfo.Text = ResMan.GetString("ContentProperties.ChangesSaved");

					// Refresh if requested
					if ("" + Request.QueryString["closeandupdate"] == "1") {
						// Prepare new link
						string newlink = null;
						// The link is the node's alias path without its culture part, with the web
						// application path added.
						newlink = Functions.AddWebApplicationPath(Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath"))));

						this.ltlScript.Text = "<script language=\"javascript\">";
						// Single quotes in the link are escaped so the JavaScript string literal
						// stays intact.
						this.ltlScript.Text += " parent.frames['header'].UpdateContentAndClose('" + Microsoft.VisualBasic.Strings.Replace(newlink, "'", "\\'", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'); ";
						this.ltlScript.Text += "</script>";
					}
				}
			}
		}

		/// <summary>
		/// Returns the CMSCachePageInfoMinutes setting, or 0 when it is absent; a non-numeric value
		/// makes Int32.Parse throw.
		/// </summary>
		protected static int GetCacheMinutes() {
			if (ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"] != null) {
				return Int32.Parse(ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"]);
			}
			return 0;
		}

		#region "Event handling"
		/// <summary>
		/// Attaches the event handlers before the base Init runs.
		/// </summary>
		override protected void OnInit(EventArgs e) {
			InitializeComponent();
			base.OnInit(e);
		}
		#endregion
    }
}
