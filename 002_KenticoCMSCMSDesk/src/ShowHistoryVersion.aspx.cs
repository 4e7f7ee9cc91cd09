/*
 * Shows one document version from the version history, picked by the VersionHistoryID query value.
 * After a read check against the current node with the same NodeID, a cms.file version shows file
 * name, path, size and an image preview or open link served by GetFile.aspx. Any other class is
 * rendered by CMSViewer1 for that version, and the file panel is hidden.
 */
using System;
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
	/// Displays a document version from the version history.
	/// </summary>
	public class ShowHistoryVersion : Page
	{
        #region "Variables"

        /// <summary>
        /// Page title text, set from resources on first load.
        /// </summary>
        protected string mtitle;
        protected Label lblHeader;
        protected CMSViewer CMSViewer1;
        protected Panel pnlFile;
        protected Literal ltlViewFileValue;
        protected Label lblViewFile;
        protected Label lblFilePathValue;
        protected Label lblFilePath;
        protected Label lblFileSizeValue;
        protected Label lblFileSize;
        protected Label lblFileNameValue;
        protected Label lblFileName;
        protected HtmlForm Form1;
        protected HtmlForm Form2;
        private object designerPlaceholderDeclaration;

        #endregion

        #region "Web Form Designer generated code"

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
        }

        #endregion

        #region "Private methods"

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

		private void Page_Load(object sender, EventArgs e)
		{
			// Get version history ID
			int VersionHistoryID = 0;
			// With no VersionHistoryID the method returns before anything is set or shown.
			if ("" + Request.QueryString["VersionHistoryID"] != "")
			{
				// Must be an integer; other text makes int.Parse throw.
				VersionHistoryID = int.Parse("" + Request.QueryString["VersionHistoryID"]);
			}
			else
			{
				return;
			}

			if (!this.Page.IsPostBack)
			{
				lblFileName.Text = ResMan.GetString("ViewFile.FileName");
				lblFilePath.Text = ResMan.GetString("ViewFile.FilePath");
				lblFileSize.Text = ResMan.GetString("ViewFile.FileSize");
				lblViewFile.Text = ResMan.GetString("ViewFile.ViewFile");
				lblHeader.Text = ResMan.GetString("ShowHistoryVersion.Header");
				mtitle = ResMan.GetString("ShowHistoryVersion.Title");
			}

			// Get document version
			TreeProvider tp = Functions.GetTreeProvider();
			VersionManager vm = new VersionManager(Functions.GetTreeProvider());
			// The version's data carries the NodeID used below to find the current document.
			TreeNode document = vm.GetVersion(VersionHistoryID);

			// Check read permission
			TreeNode node = tp.SelectSingleNode(Convert.ToInt32(document.GetValue("NodeID")));
			// Read access on the CMS.Content resource or on the node's ID path is enough; |
			// evaluates both checks.
			if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") |
			      Functions.IsAuthorizedPerNode(Convert.ToString(node.GetValue("IDPath")), TreePathTypeEnum.IDPath, NodePermissionsEnum.Read)))
			{
				Functions.RedirectToAccessDenied(Convert.ToString(document.GetValue("AliasPath")), "Read (ShowHistoryVersion.aspx)");
				return;
			}

			// Display file or page
			if (document.ClassName.ToLower() == "cms.file")
			{
				// Display info
				lblFileNameValue.Text = HttpUtility.HtmlEncode(Convert.ToString(document.GetValue("FileName")));
				// A slash is always placed between the parent path and the file name.
				lblFilePathValue.Text = HttpUtility.HtmlEncode(Functions.RemoveCultureFromAliasPath(document.GetParentPath(TreePathTypeEnum.AliasPath)) + "/" + Convert.ToString(document.GetValue("FileName")));
				lblFileSizeValue.Text = Convert.ToInt32(document.GetValue("FileSize")).ToString();

				// Display preview if image
				if (Microsoft.VisualBasic.Strings.InStr(";.jpg;.gif;.bmp;.png;", ";" + Path.GetExtension(Convert.ToString(document.GetValue("FileName"))).ToLower() + ";") > 0)
				{
					// Extension check as in the file picker, e.g. ".GIF" lowercased is found in
					// the list and gives an inline image.
					this.ltlViewFileValue.Text = "<img src=\"GetFile.aspx?versionHistoryID=" + VersionHistoryID.ToString() + "\">";
				}
				else
				{
					ltlViewFileValue.Text = "<a href=\"GetFile.aspx?versionhistoryid=" + VersionHistoryID.ToString() + "\" target=\"_blank\">" + ResMan.GetString("ViewFile.OpenDocument") + "</a>";
				}

				// Hide viewer
				CMSViewer1.Visible = false;
			}
			else
			{
				// Set viewer
				CMSViewer1.VersionHistoryID = Int32.Parse(Request.QueryString["VersionHistoryID"] + "");

				if (document.ClassName.ToLower() == "cms.menuitem")
				{
					// Menu items use the history view transformation; other classes keep the
					// viewer's configured transformation.
					CMSViewer1.TransformationName = "cms.menuitem.historyview";
				}

				// Hide file panel
				pnlFile.Visible = false;
			}
		}
        #endregion
    }
}
