/*
 * Shows a document picked in a CMS Desk picker. For a file document it fills name, path and size
 * labels and adds a preview or an open link. For any other document it hides that table and lists
 * the files beneath it in CMSDataGrid1. Page_Load reads idpath, culture, VersionHistoryID and
 * style from the query string, resolves the latest or a history version of the node, checks read
 * permission and picks a branch by class name. When style is set it also builds an onclick span
 * that sends a file URL or path back to the opener window, and CMSDataGrid1_DataBind repeats that
 * URL, path and preview logic for each grid row.
 */
using System;
using System.Configuration;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Preview of selected node (page body).
	/// </summary>
	public class SelectNodeView : Page
	{
		#region "Variables"

		protected Label lblFileName;
		protected Label lblFileNameValue;
		protected Label lblFileSize;
		protected Label lblFileSizeValue;
		protected Label lblFilePath;
		protected Label lblFilePathValue;
		protected Label lblViewFile;
		/// <summary>
		/// Receives raw HTML markup (select span plus preview), so any value put into it must
		/// already be encoded by the code that builds it.
		/// </summary>
		protected Literal ltlViewFileValue;
		/// <summary>
		/// Table of single-file details; hidden when the node is not a cms.file document and the
		/// grid is shown instead.
		/// </summary>
		protected HtmlTable tab1;
		/// <summary>
		/// Lists file documents below a non-file node; hidden when a single file is displayed.
		/// </summary>
		protected CMSDataGrid CMSDataGrid1;
		private object designerPlaceholderDeclaration;

		#endregion


		#region "Web Form Designer generated code"

		/// <summary>
		/// Handlers are attached before base.OnInit, so Page_Load is already subscribed when the
		/// Load event fires.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(this.Page_Load);
			this.CMSDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.CMSDataGrid1_DataBind);
		}

		#endregion


		#region "Private methods"

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(object sender, EventArgs e)
		{
			// Concatenating with "" turns a missing query value into an empty string instead of
			// null.
			string nodeIdPath = "" + Request.QueryString["idpath"] + "";
			string culture = "" + Request.QueryString["culture"] + "";
			TreeProvider tree = Functions.GetTreeProvider();
			TreeNode node = null;

			int versionHistoryId = 0;
			if ("" + Request.QueryString["VersionHistoryID"] + "" != "")
			{
				// The value must be an integer when present; int.Parse throws on any other text.
				versionHistoryId = int.Parse("" + Request.QueryString["VersionHistoryID"]);
			}

			// Absolute GetFile.aspx URL under the web application root; previews of history
			// versions below use a relative GetFile.aspx instead.
			string getFileUrl = ResolveUrl(Functions.AddWebApplicationPath("/GetFile.aspx"));

			if (!this.Page.IsPostBack)
			{
				this.lblFileName.Text = ResMan.GetString("ViewFile.FileName");
				this.lblFilePath.Text = ResMan.GetString("ViewFile.FilePath");
				this.lblFileSize.Text = ResMan.GetString("ViewFile.FileSize");
				this.lblViewFile.Text = ResMan.GetString("ViewFile.ViewFile");
				this.CMSDataGrid1.Columns[1].HeaderText = ResMan.GetString("ViewFileList.FileSize");
				this.CMSDataGrid1.Columns[2].HeaderText = ResMan.GetString("ViewFileList.FilePath");
				this.CMSDataGrid1.Columns[0].HeaderText = ResMan.GetString("ViewFileList.FileName");
			}

			// If version is latest
			if (versionHistoryId == 0)
			{
				// Zero means the current document is shown, looked up by ID path in the requested
				// culture.
				node = Functions.GetNodeByIDPathAndCulture(nodeIdPath, culture);

				// If document not found, try creating new culture version
				if (node == null)
				{
					// Default document
					node = tree.SelectSingleNode(nodeIdPath, TreePathTypeEnum.IDPath);
					// The requested culture has no version, so the user is sent to create one; the
					// alias path comes from the node found by ID path alone, or is empty when none
					// exists.
					Response.Redirect("NewCultureVersion.aspx?idpath=" + nodeIdPath +
					                  "&aliaspath=" + HttpUtility.UrlEncode(node != null ? node.GetValue("aliaspath").ToString() : "") +
					                  "&culture=" + culture);
					return;
				}

				// Replaces the requested ID path with the node's own, so the permission check uses
				// the stored path.
				nodeIdPath = Convert.ToString(node.GetValue("idpath"));
				// Check "read" permission
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") |
				      Functions.IsAuthorizedPerNode(nodeIdPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Read)))
				{
					// The non-short-circuit | evaluates both checks; read access on the
					// CMS.Content resource or on this node is enough to continue.
					Functions.RedirectToAccessDenied(nodeIdPath, "Read (publish.aspx)");
					return;
				}
			}
			else
			{
				// Create version manager
				VersionManager vm = new VersionManager(tree);

				// Get version
				node = vm.GetVersion(versionHistoryId);

				// Check "read" permission
				TreeNode latestNode = tree.SelectSingleNode(Convert.ToInt32(node.GetValue("NodeID")));
				// A history version is authorized against the current node with the same NodeID,
				// since its ID path is read from the live tree.
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") |
				      Functions.IsAuthorizedPerNode(Convert.ToString(latestNode.GetValue("IDPath")), TreePathTypeEnum.IDPath, NodePermissionsEnum.Read)))
				{
					Functions.RedirectToAccessDenied(Convert.ToString(node.GetValue("AliasPath")), "Read (ViewFile.aspx)");
					return;
				}
			}

			// Get node class name
			string className = Convert.ToString(node.GetValue("ClassName"));

			// Any class other than cms.file, compared after trimming spaces and lowercasing, shows
			// the child listing instead of file details.
			if (className.Trim(' ').ToLower() != "cms.file")
			{
				// Extend path if needed
				string path = Convert.ToString(node.GetValue("aliaspath"));
				// Builds a wildcard pattern for the grid, e.g. alias path "/Images" becomes
				// "/Images/" and then "/Images/%".
				if (!path.EndsWith("/"))
				{
					path += "/";
				}
				if (!path.EndsWith("%"))
				{
					path += "%";
				}

				if (Functions.UseMultilingualSupport())
				{
					path = Functions.RemoveCultureFromAliasPath(path);
				}

				// Remove base paths
				path = Functions.RemoveBaseAliasPath(path);

				this.CMSDataGrid1.SelectNodesPath = path;
				// The preferred culture is set only when a non-blank culture came in the query
				// string.
				if (culture.Trim(' ') + "" != "")
				{
					this.CMSDataGrid1.PreferredCultureCode = culture;
				}

				this.tab1.Visible = false;
				return;
			}

			// If is file
			this.CMSDataGrid1.Visible = false;

			// Display data
			this.lblFileNameValue.Text = HttpUtility.HtmlEncode(Convert.ToString(node.GetValue("FileName")));
			// Parent alias path without its culture part, with a trailing slash ensured, e.g.
			// "/Images" plus file name "logo.png" gives "/Images/logo.png".
			string NodeAliasPath = Functions.RemoveCultureFromAliasPath(node.GetParentPath(TreePathTypeEnum.AliasPath));
			if (!NodeAliasPath.EndsWith("/"))
			{
				NodeAliasPath += "/";
			}

			string filePathValue = NodeAliasPath + Convert.ToString(node.GetValue("FileName"));
			this.lblFilePathValue.Text = HttpUtility.HtmlEncode(filePathValue);
			// Size is shown as the raw integer stored in FileSize, with no unit conversion.
			this.lblFileSizeValue.Text = Convert.ToInt32(node.GetValue("FileSize")).ToString();

			// Generate soft links for pasting in FTB editor.
			if ("" + Request.QueryString["style"] + "" != "")
			{
				// URL to file
				string fileUrl = "";
				// With CMSUseNodeIDForURLs set to "true" the file URL uses nodeid; otherwise it
				// uses the alias path with culture and base path removed.
				if (ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"] != null && ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"].ToLower() == "true")
				{
					fileUrl = getFileUrl + "?nodeid=" + Convert.ToString(node.GetValue("NodeID"));
				}
				else
				{
					string aliasPath = null;
					aliasPath = Convert.ToString(node.GetValue("AliasPath"));
					if (Functions.UseMultilingualSupport())
					{
						aliasPath = Functions.RemoveCultureFromAliasPath(aliasPath);
					}
					aliasPath = Functions.RemoveBaseAliasPath(aliasPath);
					// UrlEncode leaves apostrophes alone, so they are turned into %27 because the
					// URL ends up inside a single-quoted JavaScript string.
					fileUrl = getFileUrl + "?aliaspath=" + HttpUtility.UrlEncode(aliasPath).Replace("'", "%27");
				}

				// FREETEXTBOX INSERT IMAGE
				if (((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() == "freetextbox") & (("" + Request.QueryString["style"] + "").ToLower() == "selectimage"))
				{
					// With an editor name the click inserts an img tag into that FreeTextBox
					// instance; without one it hands the URL to the opener's SetUrl.
					if ("" + Request.QueryString["ftbName"] + "" != "")
					{
						// The editor name goes through EncodeScriptString because it comes from
						// the query string and sits inside a quoted script in an HTML attribute.
						this.ltlViewFileValue.Text = "<span onclick=\"top.window.opener.FTB_InsertText('" + EncodeScriptString(Request.QueryString["ftbName"]) + "'";
						this.ltlViewFileValue.Text += ", '<img src=\\'" + fileUrl + "\\'>');top.window.close();\" style=\"cursor:pointer;text-decoration:underline;color:blue\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
					}
					else
					{
						this.ltlViewFileValue.Text = "<span onclick=\"window.top.opener.SetUrl('" + fileUrl.Replace("'", "\\'") + "');window.top.close();window.top.opener.focus();\" style=\"cursor:pointer;color:blue;text-decoration:underline\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
					}
				}

				// Return complete file path
				if (("" + Request.QueryString["style"] + "").ToLower() == "selectpicturepath")
				{
					// Picture path init
					string HiddenProperty = "";
					// ftbName must hold two comma-separated element IDs, the hidden field that
					// receives the value and the image element that shows the preview; args[1]
					// needs the comma to exist.
					string[] args = (Request.QueryString["ftbName"]).Split(new char[] { ',' });
					HiddenProperty = HiddenProperty + EncodeScriptString(args[0]);
					string ImageObject = "";
					args = (Request.QueryString["ftbName"]).Split(new char[] { ',' });
					ImageObject = ImageObject + EncodeScriptString(args[1]);

					this.ltlViewFileValue.Text = "<span onclick=\"";
					this.ltlViewFileValue.Text += "top.window.opener.document.getElementById('" + HiddenProperty + "').value = '";

					// CMSUseNodeIDForFilePath set to "true" stores the NodeID in the hidden field;
					// otherwise the file path built above is stored and previewed through the
					// filepath parameter.
					if (ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"] != null && ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"].ToLower() == "true")
					{
						this.ltlViewFileValue.Text += Convert.ToString(node.GetValue("NodeID"));
						this.ltlViewFileValue.Text += "';";
						this.ltlViewFileValue.Text += "if (top.window.opener.document.getElementById('" + ImageObject + "') != null) {top.window.opener.document.getElementById('" + ImageObject + "').src = '" + getFileUrl + "?nodeid=" + Convert.ToString(node.GetValue("NodeID")) + "';";
					}
					else
					{
						this.ltlViewFileValue.Text += EncodeScriptString(filePathValue);
						this.ltlViewFileValue.Text += "';";

						this.ltlViewFileValue.Text += "if (top.window.opener.document.getElementById('" + ImageObject + "') != null) {top.window.opener.document.getElementById('" + ImageObject + "').src = '" + getFileUrl + "?filepath=" + HttpUtility.UrlEncode(filePathValue).Replace("'", "%27") + "';";
					}

					// The image element is shown and its src set only when the opener page has
					// that element; the hidden field is set in every case.
					this.ltlViewFileValue.Text += "top.window.opener.document.getElementById('" + ImageObject + "').style.display = 'block';}";
					this.ltlViewFileValue.Text += "top.window.close();\" style=\"cursor:pointer;text-decoration:underline;color:blue\">" + ResMan.GetString("FileViewHeader.SelectDocument") + "</span><br>";
				}


				// This condition and the FreeTextBox one above exclude each other on the editor
				// setting, so at most one of them sets the select span for selectimage.
				if (((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() != "freetextbox") && (("" + Request.QueryString["style"] + "").ToLower().Trim() == "selectimage"))
				{
					this.ltlViewFileValue.Text = "<span onclick=\"window.top.opener.SetUrl('" + fileUrl + "');window.top.close();window.top.opener.focus();\" style=\"cursor:pointer;color:blue;text-decoration:underline\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
				}
			}

			// Display preview
			if (Microsoft.VisualBasic.Strings.InStr(";.jpg;.gif;.bmp;.png;", ";" + Path.GetExtension(Convert.ToString(node.GetValue("FileName"))).ToLower() + ";") > 0)
			{
				// The extension is lowercased and wrapped in semicolons, e.g. "Photo.PNG" gives
				// ";.png;", which is found in the list, so an inline image is shown; other
				// extensions get an open link.
				if (versionHistoryId == 0)
				{
					// The preview is appended with +=, so it follows any select span written
					// above.
					this.ltlViewFileValue.Text += "<img src=\"" + getFileUrl + "?nodeid=" + Convert.ToString(node.GetValue("NodeID")) + "\">";
				}
				else
				{
					this.ltlViewFileValue.Text += "<img src=\"GetFile.aspx?versionHistoryID=" + versionHistoryId.ToString() + "\">";
				}
			}
			else
			{
				if (versionHistoryId == 0)
				{
					this.ltlViewFileValue.Text += "<a href=\"" + getFileUrl + "?nodeid=" + Convert.ToString(node.GetValue("NodeID")) + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
				}
				else
				{
					this.ltlViewFileValue.Text += "<a href=\"GetFile.aspx?versionhistoryid=" + versionHistoryId.ToString() + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
				}
			}
		}


		/// <summary>
		/// Builds, per grid row, a preview cell and a select cell from the row's node ID (cell 7),
		/// alias path (cell 6), file name (cell 0) and path (cell 2).
		/// </summary>
		private void CMSDataGrid1_DataBind(object sender, DataGridItemEventArgs e)
		{
			// Header, footer and separator rows are skipped; only data rows get links.
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem | e.Item.ItemType == ListItemType.SelectedItem)
			{
				string resulHtmlSelect = "";
				string resulHtmlView = "";
				string url = "";

				int versionHistoryId = 0;
				if ("" + Request.QueryString["VersionHistoryID"] + "" != "")
				{
					// Re-read here because the handler runs per row and keeps no state from
					// Page_Load.
					versionHistoryId = int.Parse("" + Request.QueryString["VersionHistoryID"]);
				}

				string getFileUrl = ResolveUrl(Functions.AddWebApplicationPath("/GetFile.aspx"));
				
				if (ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"] != null && ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"].ToLower() == "true")
				{
					url = getFileUrl + "?nodeid=" + e.Item.Cells[7].Text;
				}
				else
				{
					string aliasPath = null;
					aliasPath = e.Item.Cells[6].Text;
					if (Functions.UseMultilingualSupport())
					{
						aliasPath = Functions.RemoveCultureFromAliasPath(aliasPath);
					}
					aliasPath = Functions.RemoveBaseAliasPath(aliasPath);
					url = getFileUrl + "?aliaspath=" + HttpUtility.UrlEncode(aliasPath).Replace("'", "%27");
				}

				// Cell 2 becomes parent path without culture, a slash and the file name, the same
				// form as the single-file path in Page_Load.
				e.Item.Cells[2].Text = Functions.RemoveCultureFromAliasPath(Functions.GetParentPath(e.Item.Cells[2].Text));
				if (!e.Item.Cells[2].Text.EndsWith("/"))
					e.Item.Cells[2].Text += "/";
				e.Item.Cells[2].Text += e.Item.Cells[0].Text;

				// Generate script for picture preview in CMSForm
				if (("" + Request.QueryString["style"] + "").ToLower() == "selectpicturepath")
				{
					// Same two-ID format as in Page_Load: hidden field ID, then image element ID.
					string[] args = (Request.QueryString["ftbName"]).Split(new char[] { ',' });
					string HiddenProperty = "" + EncodeScriptString(args[0]);
					args = (Request.QueryString["ftbName"]).Split(new char[] { ',' });
					string ImageObject = "" + EncodeScriptString(args[1]);

					resulHtmlSelect = "<span onclick=\"";
					resulHtmlSelect += "top.window.opener.document.getElementById('" + HiddenProperty + "').value = '";

					if (ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"] != null && ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"].ToLower() == "true")
					{
						resulHtmlSelect += e.Item.Cells[7].Text;
						resulHtmlSelect += "';";
						resulHtmlSelect += "if (top.window.opener.document.getElementById('" + ImageObject + "') != null) {top.window.opener.document.getElementById('" + ImageObject + "').src = '" + getFileUrl + "?nodeid=" + e.Item.Cells[7].Text + "';";
					}
					else
					{
						resulHtmlSelect += EncodeScriptString(e.Item.Cells[2].Text);
						resulHtmlSelect += "';";

						resulHtmlSelect += "if (top.window.opener.document.getElementById('" + ImageObject + "') != null) {top.window.opener.document.getElementById('" + ImageObject + "').src = '" + getFileUrl + "?filepath=" + HttpUtility.UrlEncode(e.Item.Cells[2].Text).Replace("'", "%27") + "';";
					}

					resulHtmlSelect += "top.window.opener.document.getElementById('" + ImageObject + "').style.display = 'block';}";
					resulHtmlSelect += "top.window.close();\" style=\"cursor:pointer;text-decoration:underline;color:blue\">" + ResMan.GetString("FileViewHeader.SelectDocument") + "</span><br>";
				}

				// Generate script for inserting urls
				if (((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() != "freetextbox") && (("" + Request.QueryString["style"] + "").ToLower().Trim() == "selectimage"))
				{
					// There is no FreeTextBox branch in the grid, so for that editor with
					// selectimage the select cell stays empty.
					resulHtmlSelect = "<span onclick=\"window.top.opener.SetUrl('" + url + "');window.top.close();window.top.opener.focus();\" style=\"cursor:pointer;color:blue;text-decoration:underline\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
				}

				// Generate preview
				if (Microsoft.VisualBasic.Strings.InStr(";.jpg;.gif;.bmp;.png;", ";" + Path.GetExtension(e.Item.Cells[0].Text).ToLower() + ";") > 0)
				{
					if (versionHistoryId == 0)
					{
						// Thumbnails are limited by maxsidesize=100; with a version ID every row
						// previews that one version.
						resulHtmlView = resulHtmlView + "<img src=\"" + getFileUrl + "?nodeid=" + HttpUtility.UrlEncode(e.Item.Cells[7].Text) + "&maxsidesize=100\">";
					}
					else
					{
						resulHtmlView = resulHtmlView + "<img src=\"GetFile.aspx?versionHistoryID=" + versionHistoryId.ToString() + "\">";
					}
				}
				else
				{
					if (versionHistoryId == 0)
					{
						resulHtmlView = resulHtmlView + "<a href=\"" + getFileUrl + "?nodeid=" + e.Item.Cells[7].Text + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
					}
					else
					{
						resulHtmlView = resulHtmlView + "<a href=\"GetFile.aspx?versionhistoryid=" + versionHistoryId.ToString() + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
					}
				}

				// Write results into table
				e.Item.Cells[3].Text = resulHtmlView;
				// Both cells are overwritten with raw HTML, replacing whatever the grid bound into
				// them.
				e.Item.Cells[4].Text = resulHtmlSelect;
			}
		}


		/// <summary>
		/// Null becomes an empty string. Backslashes are doubled first, so the backslashes added
		/// for quotes and line breaks are not doubled again.
		/// </summary>
		private static string EncodeScriptString(string value)
		{
			// Example: O'Brien becomes O\'Brien, a valid literal inside single quotes in
			// JavaScript.
			string escaped = ("" + value).Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
			// The result is HTML-encoded because it sits inside a double-quoted onclick attribute;
			// the browser decodes entities before running the script.
			return HttpUtility.HtmlEncode(escaped);
		}

		#endregion
	}
}
