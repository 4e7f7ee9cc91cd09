/*
 * Restores a deleted document from a version history record, then offers a link to it and an OK
 * button back to the calling page. On first load it finds the parent the document lived under,
 * requires Create rights there, calls the restore and builds the link. Postbacks only handle OK,
 * using the referrer kept in ViewState.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	public class Restore : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Literal ltlLink;
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
			// Get resource strings
            lblHeader.Text = ResMan.GetString("Restore.Header");
            btnOK.Text = ResMan.GetString("Restore.OK");
            
            // Messages are cleared on every request so that text kept in ViewState from an earlier
            // request is not shown again.
            ltlScript.Text = "";
			lblInfo.Text = "";
			lblError.Text = "";
			ltlLink.Text = "";

            if (!Page.IsPostBack)
            {
                // The referrer is kept on first load only, so OK returns to the page that opened
                // this one rather than to this page after its own postback.
                ViewState["referer"] = Convert.ToString(Request.UrlReferrer);

                TreeProvider tree = Functions.GetTreeProvider();
                // A missing or non-numeric versionHistoryID throws here.
                int versionHistoryID = int.Parse("" + Request.QueryString["versionHistoryID"]);
                VersionManager versionMan = new VersionManager(tree);
                TreeNode verNode = versionMan.GetVersion(versionHistoryID);
                TreeNode node = null;
                // The stored version's parent alias path must still resolve; otherwise the error
                // names the missing parent by its name path.
                TreeNode parent = tree.SelectSingleNode(verNode.GetParentPath(TreePathTypeEnum.AliasPath), TreePathTypeEnum.AliasPath);

                if (parent == null)
                {
                    lblError.Text = ResMan.GetString("Restore.ErrorParentDoesNotExist") + " " + verNode.GetParentPath(TreePathTypeEnum.NamePath);
                    return;
                }

                // The document is created again below its parent, so restoring needs the right to create it there
                string parentIdPath = Convert.ToString(parent.GetValue("IDPath"));
                // Any one of Create on the document class, Create on content, or Create on the
                // parent node allows the restore.
                if (!(Functions.IsAuthorizedPerClass(verNode.ClassName, "Create") || Functions.IsAuthorizedPerResource("CMS.Content", "Create") || Functions.IsAuthorizedPerNode(parentIdPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Create)))
                {
                    Functions.RedirectToAccessDenied(parentIdPath, "Restore document (restore.aspx)");
                    return;
                }

                // This runs only on the first request, so the OK postback never restores a second
                // time.
                node = versionMan.RestoreDeletedNode(versionHistoryID);
                lblInfo.Text = ResMan.GetString("Restore.DocumentRestored");

                // set the show result target               
                if (Functions.GetConfigValue("CMSMyDeskLinkTarget").ToLower() == "site")
                {
                    ltlLink.Text = "<a href=\"../browse/default.aspx?expandidpath=" + Convert.ToString(node.GetValue("IDPath")) + "\" target=\"desktop\">" + ResMan.GetString("Restore.ClickHere") + "</a>";

                }
                else
                {
                    ltlLink.Text = "<a href=\"contentframeset.aspx?expandidpath=" + Convert.ToString(node.GetValue("IDPath")) + "&expandmode=edit\" target=\"desktop\">" + ResMan.GetString("Restore.ClickHere") + "</a>";
                }
            }
		}

		#endregion

		#region "Operations methods"

		
		/// <summary>
		///returns back to the dialog where result should be shown
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			Response.Redirect(Convert.ToString(ViewState["referer"]) + "#update" + DateAndTime.Now.ToString());
		}

		#endregion

		#region Web Form Designer generated code

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}

		#endregion
	}
}
