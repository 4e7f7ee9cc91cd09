/*
 * Serves the form that creates or edits a news node with title, summary, text and release date.
 * Page_Load keeps the action and node path in ViewState on the first request and, for an edit,
 * fills the fields from the node, writing the date as month/day/year. btnOK_Click checks rights,
 * gathers all validation messages before stopping, parses the date back from that same
 * month/day/year form, then inserts under the stored path or updates the node and writes a refresh
 * script for the 'header' frame. After an insert the state switches to edit.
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
	///		Summary description for News_Edit.
	/// </summary>
	public class News_Edit : System.Web.UI.Page {
		protected System.Web.UI.WebControls.Label lblHeader, lblInfo, lblNewsTitle, lblNewsSummary, lblError;
		protected System.Web.UI.WebControls.TextBox txtNewsTitle;
		protected System.Web.UI.WebControls.Button btnOK, btnCancel;
		[System.CLSCompliantAttribute(false)]
		protected FreeTextBox txtNewsSummary;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Label lblNewsText, lblNewsReleaseDate;
		[System.CLSCompliantAttribute(false)]
		protected FreeTextBoxControls.FreeTextBox txtNewsText;
		protected System.Web.UI.WebControls.TextBox txtNewsReleaseDate;

		/// <summary>
		/// Read access is checked against the query-string idpath on every request, postbacks
		/// included.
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
			
			this.lblError.Text = "";
			this.ltlScript.Text = "";
			this.lblInfo.Text = "";
			if (!this.Page.IsPostBack) {
				// Trimmed and lower-cased; only "insert" and "edit" are tested, and any other
				// value is saved through the modify branch.
				this.ViewState["action"] = Strings.LCase(Strings.Trim("" + Request.QueryString["action"] + ""));
				this.ViewState["IDPath"] = "" + Request.QueryString["idpath"];
				this.lblHeader.Text = ResMan.GetString("News_Edit.Header");
				this.lblNewsTitle.Text = ResMan.GetString("News_Edit.NewsTitle");
				this.lblNewsSummary.Text = ResMan.GetString("News_Edit.NewsSummary");
				this.lblNewsText.Text = ResMan.GetString("News_Edit.NewsText");
				this.lblNewsReleaseDate.Text = ResMan.GetString("News_Edit.ReleaseDate");
				this.btnOK.Text = ResMan.GetString("News_Edit.OK");
				this.btnCancel.Text = ResMan.GetString("News_Edit.Cancel");



				if (Convert.ToString(this.ViewState["action"]) == "edit") {
					TreeProvider tree = null;
					TreeNode node = null;

					tree = Functions.GetTreeProvider();
					node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);

					if (node != null) {
						this.txtNewsTitle.Text = "" + Convert.ToString(node.GetValue("NewsTitle")) + "";
						this.txtNewsText.Text = "" + Convert.ToString(node.GetValue("NewsText")) + "";
						this.txtNewsSummary.Text = "" + Convert.ToString(node.GetValue("NewsSummary")) + "";
						// The date is written as month/day/year without leading zeros, the form
						// btnOK_Click splits on '/'. A null value converts to DateTime.MinValue
						// and shows as 1/1/1.
						this.txtNewsReleaseDate.Text = "" + Convert.ToDateTime(node.GetValue("NewsReleaseDate")).Month + "/" + Convert.ToDateTime(node.GetValue("NewsReleaseDate")).Day + "/" + Convert.ToDateTime(node.GetValue("NewsReleaseDate")).Year + "";

					}
				}
			}
		}
		
		private void btnOK_Click(object sender, System.EventArgs e) {
			// Starts as null; appending to null yields just the appended text, and the "" +
			// ErrorMessage + "" test below treats a null as no error.
			string ErrorMessage = null;
			DateTime NewsReleaseDate = DateTime.MinValue;

			#region "Security"

			// Insert needs Create on the CMS.News class; every other action needs Modify on the
			// stored node, and the CMS.Content right passes either check.
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// Check permissions
				if (
					!(Functions.IsAuthorizedPerClass("CMS.News", "Create") || 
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

			// The checks append instead of returning, so title, text and date errors show
			// together.
			if ("" + this.txtNewsTitle.Text.Trim() + "" == "") {
				ErrorMessage += ResMan.GetString("News_Edit.ErrorEmptyNewsTitle");
			}
			
			if ("" + this.txtNewsText.Text.Trim() + "" == "") {
				ErrorMessage += ResMan.GetString("News_Edit.ErrorEmptyNewsText");
			}
			
			// NewsReleaseDate
			try {
				// Parts 0, 1 and 2 of the slash-split text are month, day and year. Fewer than
				// three parts, a non-number or an impossible date such as month 13 throws, and the
				// catch turns every such case into one message.
				NewsReleaseDate = new DateTime(Int32.Parse(this.txtNewsReleaseDate.Text.Split('/')[2]), Int32.Parse(this.txtNewsReleaseDate.Text.Split('/')[0]), Int32.Parse(this.txtNewsReleaseDate.Text.Split('/')[1]));
			} catch (Exception) {
				ErrorMessage += ResMan.GetString("News_Edit.ErrorWrongReleaseDateTime");
			}
			
			if (("" + ErrorMessage + "") != "") {
				this.lblError.Text = ErrorMessage;
				return;
			}
			
			TreeProvider tree = null;
			TreeNode node = null;
			 
			tree = Functions.GetTreeProvider();
			tree.Connection.DataConnection.Open();
			
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				node = new TreeNode("CMS.News", tree);
			} else {
				node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
			}

			// Multilanguage support - set NodeAlias, same with default culture version
			if (Functions.UseMultilingualSupport() && "" + Request.QueryString["defaultcultureidpath"] != "") {
				// Unlike the article form, the alias copy runs on update as well as insert; the
				// default-culture path is read from the live query string.
				node.SetValue("NodeAlias", (object)Convert.ToString(tree.SelectSingleNode(Request.QueryString["defaultcultureidpath"], TreePathTypeEnum.ExactPath).GetValue("NodeAlias")));
			}
			node.SetValue("NodeName", (object)this.txtNewsTitle.Text);
			node.SetValue("NewsTitle", (object)this.txtNewsTitle.Text);
			node.SetValue("NewsSummary", (object)this.txtNewsSummary.Text);
			node.SetValue("NewsText", (object)this.txtNewsText.Text);
			node.SetValue("NewsReleaseDate", (object)NewsReleaseDate);

			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// On insert the stored IDPath names the parent the new node goes under.
				node.Insert(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
			} else {
				node.Update();
			}


			this.lblInfo.Text = ResMan.GetString("News_Edit.Saved");

			tree.Connection.DataConnection.Close();
			
			this.ltlScript.Text = "<" + "script language=\"javascript\">";

			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// After an insert the script gets the new node's path and the parent path, both
				// escaped for a JavaScript string.
				this.ltlScript.Text += (" parent.frames['header'].RefreshAfterInsert('" + HttpUtility.JavaScriptStringEncode(Convert.ToString(node.GetValue("idpath"))) + "', '" + HttpUtility.JavaScriptStringEncode(Convert.ToString(this.ViewState["IDPath"])) + "'); ");
			} else {
				this.ltlScript.Text += (" parent.frames['header'].ReloadSelectedNode(); ");
			}

			this.ltlScript.Text += ("</" + "script>");

			// Switching to edit with the new node's path keeps later OK clicks from inserting
			// again.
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
		/// <summary>
		/// Wires Load and both button clicks before base.OnInit runs.
		/// </summary>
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
