/*
 * Code-behind for the current user's recycle bin, which lists deleted document versions and lets
 * the user destroy them one at a time or all at once. Page_Load localizes the texts, passes the
 * user ID to the grid and reads the displayerror query flag; the ItemDataBound handler adds a
 * confirmation and a tooltip to each row's delete button. DeleteItem destroys one version's node
 * history after a permission check. btnEmptyRecBin_Click walks every recycle bin row, skips rows
 * the user may not destroy, and redirects back with displayerror=true if any were skipped. Both
 * paths remove the friendly URL, and the attachment for cms.file documents, before destroying
 * history.
 */
using System;
using System.Data;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class ListMyRecycleBin : System.Web.UI.Page
    {

        protected string restoreHint;
		protected Literal ltlConfirmScript;
		protected Label lblError;
		protected Button btnEmptyRecBin;
		/// <summary>
		/// Filled in Page_Load and applied as the title of each row's delete button by
		/// QueryDataGrid1_DataBind.
		/// </summary>
		protected string destroyHint;
		protected Label lblHeader;
		protected QueryDataGrid QueryDataGrid1;

		private object designerPlaceholderDeclaration;

		#region "Constructor"

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_DataBind);
			this.btnEmptyRecBin.Click += new System.EventHandler(this.btnEmptyRecBin_Click);
		}


		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
		
		#endregion

		
		#region "Private methods"

		private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}


		private void Page_Load(object sender, System.EventArgs e) 
		{
			lblHeader.Text = ResMan.GetString("ListMyRecycleBin.Header");
			restoreHint = ResMan.GetString("ListMyRecycleBin.RestoreHint");
			destroyHint = ResMan.GetString("ListMyRecycleBin.DestroyHint");
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ListMyRecycleBin.Restore");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ListMyRecycleBin.NodeNamePath");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ListMyRecycleBin.ModifiedWhen");

			QueryDataGrid1.WhereCondition = Functions.GetUserID().ToString();

            // Exposes the destroy confirmation text to the page's client-side code as a hidden
            // input with id confirmationText.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("RecycleBin.ConfirmDestroy") + "\">";

            btnEmptyRecBin.Text = ResMan.GetString("ListMyRecycleBin.EmptyRecycleBin");

            // Clear label
            lblError.Text = "";
            // Prefixing with "" turns a missing parameter into an empty string, so only the exact
            // value true shows the partial-failure message. btnEmptyRecBin_Click adds that value
            // when it redirects.
            if ("" + Request.QueryString["displayerror"] == "true")
            {
                lblError.Text = ResMan.GetString("ListMyRecycleBin.ErrorSomeNotDestroyed");
            }

			// Add confirmation for btnEmptyRecBin
            btnEmptyRecBin.Attributes.Add("onclick", "return confirm('" + ResMan.GetString("ListMyRecycleBin.ConfirmEmptyRecBin").Replace("'", "\\'") + "');");
		}


		/// <summary>
		/// Runs for every grid item, but only Item and AlternatingItem rows are changed; headers
		/// and footers are skipped. The cast expects each data row's first cell to hold an
		/// ImageButton named btnDelete.
		/// </summary>
		private void QueryDataGrid1_DataBind(Object sender, DataGridItemEventArgs e) 
		{
			ImageButton btn = null;

			if ((e.Item.ItemType == ListItemType.Item) || (e.Item.ItemType == ListItemType.AlternatingItem)) 
			{
				// Find and delete button
				btn = (ImageButton) e.Item.Cells[0].FindControl("btnDelete");
				btn.Attributes.Add("OnClick", "return ConfirmDestroy();");
				btn.Attributes.Add("title", destroyHint);
			}				
		}


		/// <summary>
		/// Grid command handler for a single row. CommandArgument carries the version history ID as
		/// text, for example "42" becomes 42, and VersionManager.GetVersion loads the document
		/// version from that ID.
		/// </summary>
		public void DeleteItem(object sender, DataGridCommandEventArgs e) 
		{
            int versionHistoryId = int.Parse(Convert.ToString(e.CommandArgument));
			
			TreeNode tn = null;
			TreeProvider tree = Functions.GetTreeProvider();
			VersionManager vm = new VersionManager(tree);
			
			// Get version
			tn = vm.GetVersion(versionHistoryId);

			string AliasPath = Convert.ToString(tn.GetValue("IDPath"));
			int aclid = Convert.ToInt32(tn.GetValue("ACLID"));
			string className = tn.ClassName;

			// Check whether user is allowed to destroy node
			if (!Functions.IsAuthorizedPerResource("CMS.Content", "Destroy") &&
				!Functions.IsAuthorizedPerClass(className, "Destroy") &&
				!tree.SecurityProvider.IsAuthorizedPerACL(aclid, NodePermissionsEnum.Destroy, Functions.GetUserID()))
			{
                // Reached only when the user holds none of three grants: Destroy on CMS.Content,
                // Destroy on the document's class, or Destroy in the node's ACL. The message is
                // shown and nothing is deleted.
                lblError.Text = ResMan.GetString("ListMyRecycleBing.ErrorNotAllowedToDestroy");
                return;
            }

			// Uses values read from the loaded version, AliasPath and FileName, to remove the
			// friendly URL and the cms.file attachment before the node history is destroyed.
			Functions.DeleteFriendlyURL(Convert.ToString(tn.GetValue("AliasPath")));
			if (tn.ClassName.ToLower() == "cms.file")
			{
				Functions.DeleteAttachment(Convert.ToString(tn.GetValue("AliasPath")), Convert.ToString(tn.GetValue("FileName")));
			}
				
			// We are not going to check in the history
			vm.DestroyNodeHistory(Convert.ToInt32(tn.GetValue("NodeID")));

			// Reload page
			Response.Redirect(Page.Request.Url.ToString());
		}


		#region "Event handlers"

		/// <summary>
		/// Destroys every version that cms.root.selectmyrecyclebin returns for the current user.
		/// Unlike DeleteItem, it does not stop at a row the user is not allowed to destroy, so one
		/// forbidden document does not block the rest.
		/// </summary>
		private void btnEmptyRecBin_Click(Object sender, System.EventArgs e) 
		{
			// Destroy only nodes that the current user created
			DataSet dsVersion = null;
			DataRow drVersion = null;

			bool success = true;

	
			TreeProvider tree = new TreeProvider();
			VersionManager vm = new VersionManager(tree);
			TreeNode tn = null;

			// Ignore security for super admins
			bool ignorsecurity = Functions.IsAuthorizedPerResource("CMS.Content", "Destroy");

			// Select all version in current user recycle bin
			dsVersion = tree.Connection.ExecuteQuery("cms.root.selectmyrecyclebin", null, Functions.GetUserID().ToString());

			int aclid = 0;
			string className = null;

			foreach (DataRow currentRow in dsVersion.Tables[0].Rows) 
			{
				drVersion = currentRow;

				// Get version from DB
				tn = vm.GetVersion(Convert.ToInt32(drVersion["versionHistoryId"]));
				
				string AliasPath = Convert.ToString(tn.GetValue("IDPath"));

				aclid = Convert.ToInt32(tn.GetValue("ACLID"));
				className = tn.ClassName;


				// Check whether user is allowed to destroy node
				if (!ignorsecurity &&
					!Functions.IsAuthorizedPerClass(className, "Destroy") &&
					!tree.SecurityProvider.IsAuthorizedPerACL(aclid, NodePermissionsEnum.Destroy, Functions.GetUserID()))
				{

					// A forbidden row is left in place and marks the run as partly failed.
					// ignorsecurity is computed once before the loop, so holders of the global
					// CMS.Content Destroy permission skip both per-row checks for every row.
					success = false;
					continue;
				}

				Functions.DeleteFriendlyURL(Convert.ToString(tn.GetValue("AliasPath")));

				if (tn.ClassName.ToLower() == "cms.file")
				{
					Functions.DeleteAttachment(Convert.ToString(tn.GetValue("AliasPath")), Convert.ToString(tn.GetValue("FileName")));
				}

                // We are not going to check in the history
				vm.DestroyNodeHistory(Convert.ToInt32(drVersion["NodeID"]));
			}

			// If any row was skipped, the page reloads with displayerror=true, which Page_Load
			// turns into the ErrorSomeNotDestroyed message; otherwise the page simply reloads.
			if (!success)
			{
				Response.Redirect(Page.Request.Url.ToString() + "?displayerror=true");
			}
			else
			{
				// Reload page
				Response.Redirect(Page.Request.Url.ToString());
			}
		}

		#endregion
		#endregion		
    }
}
