/*
 * Serves the form that creates or edits an article node in the content tree. On the first request
 * Page_Load stores the action and node path from the query string in ViewState, fills the labels
 * from resource strings and, for an edit, loads the node's name and text. btnOK_Click reads those
 * ViewState values back, checks rights, inserts a new node under the stored path or updates the
 * stored node, and writes a script that refreshes the 'header' frame. After an insert it switches
 * the state to edit, so later saves update the new node.
 */
namespace Kentico.CMS.CMSDesk {
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using FreeTextBoxControls;
	using Microsoft.VisualBasic;
	using Kentico.CMS.TreeEngine;
	using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

	/// <summary>
	///		Summary description for Article_Edit.
	/// </summary>
	public class Article_Edit : System.Web.UI.Page {
		protected System.Web.UI.WebControls.Label lblHeader, lblInfo, lblArticleName, lblArticleText, lblError;
		protected System.Web.UI.WebControls.TextBox txtArticleName;
		protected System.Web.UI.WebControls.Button btnOK, btnCancel;
		[System.CLSCompliantAttribute(false)]
		protected FreeTextBox txtArticleText;
		protected System.Web.UI.WebControls.Literal ltlScript;

		/// <summary>
		/// Runs on every request, postbacks included, so the read check always uses the
		/// query-string idpath; either the node permission or the CMS.Content resource permission
		/// is enough.
		/// </summary>
		private void Page_Load(System.Object sender, System.EventArgs e) {
			// Check permissions
			if (!(
				Functions.IsAuthorizedPerNode("" + Request.QueryString["idpath"], TreePathTypeEnum.ExactPath, NodePermissionsEnum.Read) || 
				Functions.IsAuthorizedPerResource("CMS.Content", "Read")
			)) {
				Functions.RedirectToAccessDenied("" + Request.QueryString["idpath"], "Read");
				return;
			}
			
			// Cleared on each request so a script written by the last click is sent only once.
			this.lblError.Text = "";
			this.ltlScript.Text = "";
			this.lblInfo.Text = "";
			if (!this.Page.IsPostBack) {
				// Trimmed and lower-cased, so " Edit " becomes "edit"; only "insert" and "edit"
				// are tested, and any other value falls into the modify branch of btnOK_Click.
				this.ViewState["action"] = Strings.LCase(Strings.Trim("" + Request.QueryString["action"] + ""));
				this.ViewState["IDPath"] = "" + Request.QueryString["idpath"];
				this.lblHeader.Text = ResMan.GetString("Article_Edit.Header");
				this.lblArticleName.Text = ResMan.GetString("Article_Edit.ArticleName");
				this.lblArticleText.Text = ResMan.GetString("Article_Edit.ArticleText");
				this.btnOK.Text = ResMan.GetString("Article_Edit.OK");
				this.btnCancel.Text = ResMan.GetString("Article_Edit.Cancel");

				if (Convert.ToString(this.ViewState["action"]) == "edit") {
					TreeProvider tree = null;
					TreeNode node = null;

					tree = Functions.GetTreeProvider();
					node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);

					// If no node exists at the path the fields stay empty.
					if (node != null) {
						this.txtArticleName.Text = "" + Convert.ToString(node.GetValue("ArticleName")) + "";
						this.txtArticleText.Text = "" + Convert.ToString(node.GetValue("ArticleText")) + "";
					}
				}
			}
		}
		
		private void btnOK_Click(object sender, System.EventArgs e) {
			#region "Security"

			// Insert needs Create on the CMS.Article class; every other action needs Modify on the
			// node at the stored path, and the CMS.Content right passes either check.
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// Check permissions
				if (
					!(Functions.IsAuthorizedPerClass("CMS.Article", "Create") || 
					Functions.IsAuthorizedPerResource("CMS.Content", "Create"))
				) {
					Functions.RedirectToAccessDenied(Convert.ToString(this.ViewState["IDPath"]), "Create");
					return;
				}
			} else {
				// Check permissions
				if (
					!(Functions.IsAuthorizedPerNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath, NodePermissionsEnum.Modify) || 
					Functions.IsAuthorizedPerResource("CMS.Content", "Modify"))
				) {
					Functions.RedirectToAccessDenied(Convert.ToString(this.ViewState["IDPath"]), "Modify");
					return;
				}
			}

			#endregion

			// Only the name is required; an empty or all-blank name stops before the tree is
			// touched.
			if ("" + this.txtArticleName.Text.Trim() + "" == "") {
				this.lblError.Text = ResMan.GetString("Article_Edit.ErrorEmptyArticleName");
				return;
			}
			
			TreeProvider tree = null;
			TreeNode node = null;
			 
			tree = Functions.GetTreeProvider();
			tree.Connection.DataConnection.Open();
			
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				node = new TreeNode("CMS.Article", tree);
				node.SetValue("NodeName", (object)this.txtArticleName.Text);
				node.SetValue("ArticleName", (object)this.txtArticleName.Text);
				node.SetValue("ArticleText", (object)this.txtArticleText.Text);

				// Multilanguage support - set NodeAlias, same with default culture version
				if (Functions.UseMultilingualSupport() && "" + Request.QueryString["defaultcultureidpath"] != "") {
					// With multilingual support on and a default-culture path given, the new node
					// copies NodeAlias from the node at that path; this path comes from the live
					// query string, not from ViewState.
					node.SetValue("NodeAlias", (object)Convert.ToString(tree.SelectSingleNode(Request.QueryString["defaultcultureidpath"], TreePathTypeEnum.ExactPath).GetValue("NodeAlias")));
				}
				// On insert the stored IDPath names the parent the new node goes under.
				node.Insert(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
			} else {
				node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
				node.SetValue("NodeName", (object)this.txtArticleName.Text);
				node.SetValue("ArticleName", (object)this.txtArticleName.Text);
				node.SetValue("ArticleText", (object)this.txtArticleText.Text);

				node.Update();
			}


			this.lblInfo.Text = ResMan.GetString("Article_Edit.Saved");

			tree.Connection.DataConnection.Close();
			
			// After an insert the script passes the new node's path and the parent path, both
			// escaped for a JavaScript string; after an edit it reloads the selected node.
			this.ltlScript.Text = "<" + "script language=\"javascript\">";

			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				this.ltlScript.Text += (" parent.frames['header'].RefreshAfterInsert('" + HttpUtility.JavaScriptStringEncode(Convert.ToString(node.GetValue("idpath"))) + "', '" + HttpUtility.JavaScriptStringEncode(Convert.ToString(this.ViewState["IDPath"])) + "'); ");
			} else {
				this.ltlScript.Text += (" parent.frames['header'].ReloadSelectedNode(); ");
			}

			this.ltlScript.Text += ("</" + "script>");

			// Switching to edit with the new node's path makes a second OK click update this node
			// instead of inserting a copy.
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				this.ViewState["action"] = "edit";
				this.ViewState["IDPath"] = node.GetValue("IDPath");
			}
		}
		private void btnCancel_Click(object sender, System.EventArgs e) {
			this.ltlScript.Text = "<" + "script language=\"javascript\">";
			// Cancel saves nothing; the script moves the browser back two history entries.
			this.ltlScript.Text += (" history.go(-2); ");
			this.ltlScript.Text += ("</script>");
		}

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}
		#endregion
	}
}
