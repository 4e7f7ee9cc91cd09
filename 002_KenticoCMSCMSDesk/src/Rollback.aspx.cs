/*
 * Confirms and performs a rollback of a document to a chosen version history record. Page_Load
 * reads the version and node IDs from the query string and redirects if Read is denied. It then
 * runs a chain of checks (Modify rights, checkout state, workflow step and version ownership), and
 * the first check that fails disables the button and sets the message. The click handler relies on
 * the button state that Page_Load recomputes on every request.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.WorkflowEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
	public class Rollback : System.Web.UI.Page
	{
		protected int versionHistoryId;
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Button btnRollBack;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
			lblHeader.Text = ResMan.GetString("Rollback.Header");
            btnRollBack.Text = ResMan.GetString("Rollback.Rollback");
			lblInfo.Text = ResMan.GetString("Rollback.Confirm");
			btnCancel.Text = ResMan.GetString("Rollback.Cancel");

            // Saved so that Cancel can return to the history page with the same idpath, node ID
            // and culture.
            ViewState["historyUrl"] = "history.aspx?idpath=" + Request.QueryString["idpath"] + "&nodeid=" + Request.QueryString["nodeid"] + "&culture=" + Request.QueryString["culture"];
			this.versionHistoryId = int.Parse("" + Request.QueryString["VersionHistoryID"]);
            // Both IDs must be numeric; a missing value throws.
            int nodeID = int.Parse("" + Request.QueryString["NodeID"]);

            TreeProvider tree = Functions.GetTreeProvider();
			TreeNode node = tree.SelectSingleNode(nodeID);
            string idPath = Convert.ToString(node.GetValue("idpath"));
						
			// Each later check runs only while enabled is still true, so lblInfo keeps the reason
			// from the first check that failed.
			bool enabled = false;
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.ItemID, NodePermissionsEnum.Read)))
            {
                // redirect page to page informing about access denied, should be called each time permissions denied to particular page
                Functions.RedirectToAccessDenied(idPath, "Read (history.aspx)");
                return;
            }
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Modify") | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.ItemID, NodePermissionsEnum.Modify)))
            {
				enabled = false;
				lblInfo.Text = ResMan.GetString("Rollback.NotAllowedToModify");
			}
			else
			{
				enabled = true;
			}

			// check if document is not checked out
            if (enabled && (node.GetValue("CheckedOutByUserID") != null))
			{
				enabled = false;
				lblInfo.Text = ResMan.GetString("Rollback.DocumentIsCheckedOut");
			}

			WorkflowManager stepManager = new WorkflowManager(tree);
            DataClass stepDataClass = stepManager.GetStepInfo(nodeID);
            // Rollback is allowed in the "edit" and "published" steps, compared trimmed and in
            // lower case, or in any other step when the user can approve. For example, an
            // "Approval" step with a user who cannot approve disables the button.
            if (enabled && (Convert.ToString(stepDataClass.GetValue("StepName")).ToLower().Trim() != "edit") && (Convert.ToString(stepDataClass.GetValue("StepName")).ToLower().Trim() != "published") && (!stepManager.CanUserApprove(nodeID)))
			{
				enabled = false;
				lblInfo.Text = ResMan.GetString("Rollback.CannotModifyInThisStep");
			}

			// check that the version belongs to the document
			DataClass versionData = new DataClass("cms.versionhistory", this.versionHistoryId, tree.Connection);
			if (enabled && (versionData.IsEmpty() || Convert.ToInt32(versionData.GetValue("NodeID")) != nodeID))
			{
				enabled = false;
				lblInfo.Text = ResMan.GetString("Rollback.NotAllowedToModify");
			}
			btnRollBack.Enabled = enabled;
		}

		#endregion

		#region "Operations
		
		/// <summary>
		///executes the action
		/// </summary>
		private void btnRollBack_Click(object sender, System.EventArgs e)
		{
			// Page_Load set Enabled on this same postback, so every check above is applied again
			// before the rollback runs.
			if (!btnRollBack.Enabled)
			{
				return;
			}
			VersionManager verMan = new VersionManager(Functions.GetTreeProvider());
            // roll back current version
			verMan.RollbackVersion(this.versionHistoryId);
            lblInfo.Text = ResMan.GetString("Rollback.RollbackDone");
			btnRollBack.Enabled = false;
		}

		/// <summary>
		///redirects back
		/// </summary>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
            Response.Redirect(Convert.ToString(ViewState["historyUrl"]));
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
			this.btnRollBack.Click += new System.EventHandler(this.btnRollBack_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}

		#endregion
	}
}
