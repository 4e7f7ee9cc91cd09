/*
 * Shows a read-only summary of a file document in the desk and, when opened as a picker, a
 * clickable link that passes the file back to the opener window. Page_Load reads the document
 * either from its live culture version or from version history. It then checks read permission and
 * fills the name, path and size labels. Next it builds the picker link when a style is given, and
 * finally adds an image preview or an "open document" link. EncodeScriptString escapes the query
 * values that are placed inside the generated script.
 */
using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// ViewFile page.
	/// </summary>
	public class ViewFile : System.Web.UI.Page
	{
		#region "Controls"

		protected Label lblFileName;
		protected Label lblFileNameValue;
		protected Label lblFileSize;
		protected Label lblFileSizeValue;
		protected Label lblFilePath;
		protected Label lblFilePathValue;
		protected Label lblViewFile;
		protected Literal ltlViewFileValue;

		#endregion


		#region "Page events"
		
		/// <summary>
		/// Init event.
		/// </summary>
		/// <param name="sender">Sender</param>
		/// <param name="e">Event arguments</param>
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		

		/// <summary>
		/// OnInit event
		/// </summary>
		/// <param name="e">Event arguments</param>
		protected override void OnInit(EventArgs e)
		{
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
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}


		/// <summary>
		/// Page load event
		/// </summary>
		/// <param name="sender">Sender</param>
		/// <param name="e">Event arguments</param>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Get query string parameters
			string idPath = Request.QueryString["idpath"] + "";
			string culture = Request.QueryString["culture"] + "";

            // Prepare the managers and variables
            TreeProvider tree = Functions.GetTreeProvider();
			TreeNode node = null;
			int versionHistoryId = 0;
			// Resolved URL of GetFile.aspx under the web application path; every live file and
			// picture link built below starts from it.
			string imagePath = ResolveUrl(Functions.AddWebApplicationPath("/GetFile.aspx"));
		
			// A non-empty VersionHistoryID switches the page to showing a stored version instead
			// of the live document; int.Parse throws on a non-numeric value.
			if (Request.QueryString["VersionHistoryID"] + "" != "")
			{
				// Get version id
				versionHistoryId = int.Parse(Request.QueryString["VersionHistoryID"] + "");
			}
	
			// Captions are set only on the first request; on postback they come back from view
			// state.
			if (!this.Page.IsPostBack)
			{
				lblFileName.Text = ResMan.GetString("ViewFile.FileName");
				lblFilePath.Text = ResMan.GetString("ViewFile.FilePath");
				lblFileSize.Text = ResMan.GetString("ViewFile.FileSize");
				lblViewFile.Text = ResMan.GetString("ViewFile.ViewFile");
			}
	
			// Live branch: the document is looked up in the requested culture first.
			if (versionHistoryId == 0)
			{
                // Live version - get proper culture version
                node = Functions.GetNodeByIDPathAndCulture(idPath, culture);
                // No version exists in the requested culture, so the user is sent to create one;
                // aliaspath is left empty when even the default version is not found.
                if (node == null)
                {
                    // Get default version
                    node = tree.SelectSingleNode(idPath, TreePathTypeEnum.Explicit);
                    // Redirect to create version dialog
                    Response.Redirect("NewCultureVersion.aspx?idpath=" + idPath + "&aliaspath=" + (node == null ? "" : Convert.ToString(node.GetValue("aliaspath"))) + "&culture=" + culture);
                    return;
                }

                // idPath now points at the culture version, so the permission check and the
                // cms.file lookup below use that document.
                idPath = Convert.ToString(node.GetValue("idpath"));

				// Check permissions
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") || Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
				{
					// Either the resource-wide Read right or Read on this node is enough to view
					// the page.
					Functions.RedirectToAccessDenied(idPath, "Read (publish.aspx)");
					return;
				}
				
				// Get document with culture
				node = tree.SelectSingleNode(idPath, TreePathTypeEnum.Explicit, "cms.file");
			}
			else
			{
				// Version history version - Get requested document
				VersionManager versionManager = new VersionManager(tree);
				// Version branch: the node is rebuilt from the version history record.
				node = versionManager.GetVersion(versionHistoryId);

				// Permission is checked on the live node found by the version's NodeID, because
				// the version record is matched to the tree through that ID.
				TreeNode liveNode = tree.SelectSingleNode(Convert.ToInt32(node.GetValue("NodeID")));
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") || Functions.IsAuthorizedPerNode(Convert.ToString(liveNode.GetValue("IDPath")), TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
				{
					Functions.RedirectToAccessDenied(Convert.ToString(node.GetValue("AliasPath")), "Read (ViewFile.aspx)");
					return;
				}
			}

			// The file name is HTML-encoded because it is shown as label text.
			lblFileNameValue.Text = HttpUtility.HtmlEncode(Convert.ToString(node.GetValue("FileName")));

			// The displayed path is the parent's culture-free alias path plus the file name.
			string filePath = Functions.RemoveCultureFromAliasPath(node.GetParentPath(TreePathTypeEnum.Implicit));
			// A trailing slash is added only when missing: parent "/Images" with "a.jpg" gives
			// "/Images/a.jpg", while root "/" stays "/" and gives "/a.jpg".
			if (!filePath.EndsWith("/"))
			{
				filePath = filePath + "/";
			}
			string filePathValue = filePath + Convert.ToString(node.GetValue("FileName"));
			lblFilePathValue.Text = HttpUtility.HtmlEncode(filePathValue);
			lblFileSizeValue.Text = Convert.ToInt32(node.GetValue("FileSize")).ToString();

			// The style parameter is present only when the page is opened as a picker from an
			// editor or a form field.
			if (Request.QueryString["style"] + "" != "")
			{
				string pictureUrl = "";
				// With CMSUseNodeIDForURLs set to "true" in any letter case, the picture URL uses
				// the node ID; otherwise it uses the alias path.
				if ((ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"] != null) && (ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"].ToLower() == "true"))
				{
					pictureUrl = imagePath + "?nodeid=" + Convert.ToString(node.GetValue("NodeID"));
				}
				else
				{
					string path = null;
					path = Convert.ToString(node.GetValue("AliasPath"));

					if (Functions.UseMultilingualSupport())
					{
						path = Functions.RemoveCultureFromAliasPath(path);
					}
					path = Functions.RemoveBaseAliasPath(path);
					
					// Before encoding, the alias path loses its culture prefix (when multilingual
					// support is on) and its base alias path. HttpUtility.UrlEncode leaves
					// apostrophes as they are, so they are replaced with %27 to keep the
					// single-quoted script string intact.
					pictureUrl = imagePath + "?aliaspath=" + HttpUtility.UrlEncode(path).Replace("'", "%27");
				}

				// FreeTextBox with style selectimage: if an editor name is given, an img tag is
				// inserted through FTB_InsertText; otherwise the URL goes to the opener's SetUrl.
				if (((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() == "freetextbox") && (Strings.LCase(Request.QueryString["style"] + "") == "selectimage"))
				{
					if (Request.QueryString["ftbName"] + "" != "")
					{
						ltlViewFileValue.Text = "<span onclick=\"top.window.opener.FTB_InsertText('" + EncodeScriptString(Request.QueryString["ftbName"]) + "'"
							+ ", '<img src=\\'" + pictureUrl + "\\'>');top.window.close();\" style=\"cursor:pointer;text-decoration:underline;color:blue\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
					}
					else
					{
						ltlViewFileValue.Text = "<span onclick=\"window.top.opener.SetUrl('" + pictureUrl.Replace("'", "\\'") + "');window.top.close();window.top.opener.focus();\" style=\"cursor:pointer;color:blue;text-decoration:underline\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";
					}
				}

				// For a picture path field, ftbName is read as two comma-separated values: the
				// target input's ID and then the preview image's ID.
				if (Strings.LCase(Request.QueryString["style"] + "") == "selectpicturepath")
				{
					string fieldName = "";
					string imgControlID = "";
					fieldName = EncodeScriptString("" + Request.QueryString["ftbName"].Split(',')[0]);
					imgControlID = EncodeScriptString("" + Request.QueryString["ftbName"].Split(',')[1]);

					ltlViewFileValue.Text = "<span onclick=\"";
					ltlViewFileValue.Text += "top.window.opener.document.getElementById('" + fieldName + "').value = '";
					// With CMSUseNodeIDForFilePath set to "true", the field receives the node ID;
					// otherwise it receives the URL-encoded file path.
					if ((ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"] != null) && (ConfigurationSettings.AppSettings["CMSUseNodeIDForFilePath"].ToLower() == "true"))
					{
						ltlViewFileValue.Text += Convert.ToString(node.GetValue("NodeID"));
					}
					else
					{
						ltlViewFileValue.Text += HttpUtility.UrlEncode(filePathValue).Replace("'", "%27");
					}
					ltlViewFileValue.Text += "';";
					
					// The preview image is updated and shown only if the opener has an element
					// with that ID.
					ltlViewFileValue.Text += "if (top.window.opener.document.getElementById('" + imgControlID + "') != null) {" +
												"top.window.opener.document.getElementById('" + imgControlID + "').src = '" + imagePath + "?filepath=" +
												HttpUtility.UrlEncode(filePathValue).Replace("'", "%27") + "';";
					ltlViewFileValue.Text += "top.window.opener.document.getElementById('" + imgControlID + "').style.display = 'block';}";
					
					ltlViewFileValue.Text += "top.window.close();\" " +
												"style=\"cursor:pointer;text-decoration:underline;color:blue\">" + ResMan.GetString("FileViewHeader.SelectDocument") + "</span><br>";
				}

				// Editors other than FreeTextBox use the opener's SetUrl for selectimage. Each
				// picker branch assigns Text rather than appending, so the link holds only the
				// handler of the matching style.
				if (((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() != "freetextbox") & ((Request.QueryString["style"] + "").ToLower().Trim() == "selectimage"))
				{
					ltlViewFileValue.Text = "<span onclick=\"window.top.opener.SetUrl('" + pictureUrl + "');window.top.close();window.top.opener.focus();\" style=\"cursor:pointer;color:blue;text-decoration:underline\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</span><br>";				
				}
			}

			// Check file type
			string ext = Path.GetExtension(Convert.ToString(node.GetValue("FileName")));
			// The extension is wrapped in semicolons and searched in the list, so only exact
			// matches count: ".PNG" matches after lowercasing, ".jpeg" does not, and an empty
			// extension gives ";;", which is not found.
			if (Strings.InStr(";.jpg;.gif;.bmp;.png;", ";" + ext.ToLower() + ";", CompareMethod.Binary) > 0)
			{
				// Display the image
				if (versionHistoryId == 0)
				{
					// The preview is appended after any picker link; live files are fetched by
					// node ID.
					ltlViewFileValue.Text += "<img src=\"" + imagePath + "?nodeid=" + Convert.ToString(node.GetValue("nodeid")) + "\">";
				}
				else
				{
					// A version is fetched from GetFile.aspx by its history ID, relative to this
					// page.
					ltlViewFileValue.Text += "<img src=\"GetFile.aspx?versionHistoryID=" + versionHistoryId + "\">";
				}
			}
			else
			{
				if (versionHistoryId == 0)
				{
					ltlViewFileValue.Text += "<a href=\"" + imagePath + "?nodeid=" + Convert.ToString(node.GetValue("nodeid")) + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
				}
				else
				{
					ltlViewFileValue.Text += "<a href=\"GetFile.aspx?versionhistoryid=" + versionHistoryId + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
				}
			}
		}


		/// <summary>
		/// Escapes a value for use inside a single-quoted JavaScript string within an HTML attribute.
		/// </summary>
		/// <param name="value">Value to escape</param>
		private static string EncodeScriptString(string value)
		{
			// Each character is kept or replaced, so the output never holds quotes, backslashes or
			// angle brackets.
			StringBuilder sb = new StringBuilder();
			foreach (char c in value + "")
			{
				// Letters and digits are tested with char.IsLetterOrDigit, so non-ASCII letters
				// are kept as well.
				if (char.IsLetterOrDigit(c) || c == '_' || c == '-' || c == '.' || c == '$' || c == ':')
				{
					sb.Append(c);
				}
				else
				{
					sb.Append("\\u").Append(((int)c).ToString("x4"));
				}
			}
			return sb.ToString();
		}
		#endregion
	}

}
