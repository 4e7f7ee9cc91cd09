/*
 * Backs a page where a user edits which permissions each user or role is allowed or denied on one
 * document node, and whether that node inherits permissions from its ancestors. On every request
 * Page_Load finds the node from the idpath and culture query values and checks that the current
 * user may modify permissions. It then refreshes the inheritance flag, and on the first request it
 * also fills the operator list. Choosing an operator calls DisplayOperatorPermissions, which reads
 * the node's ACL rows through the per-request cache in GetACLItems and turns the allowed and
 * denied bit masks into checkboxes. btnOK_Click folds the enabled, checked boxes back into two
 * masks and saves them for the selected user or role. The inheritance links break or restore
 * inheritance and then reload the list.
 */
#region "Imports"

using System;
using System.Data;
using Kentico.CMS.TreeEngine;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

#endregion

namespace Kentico.CMS.CMSDesk
{
	public class DocumentPermissions : Page
	{
		#region "Variables"

		/// <summary>
		/// The document node being edited, resolved in Page_Load; DisplayOperatorPermissions
		/// compares each ACL row's OwnerNodeID against this node's NodeID to tell inherited rows
		/// from native ones.
		/// </summary>
		protected Kentico.CMS.TreeEngine.TreeNode node = null;
		/// <summary>
		/// Path of node IDs taken from the query string. For any path other than "/" it is replaced
		/// by the node's own stored idpath value, and every ACL call in this class passes it with
		/// TreePathTypeEnum.ExactPath.
		/// </summary>
		protected string idpath = null;
		/// <summary>
		/// Recomputed on every request in Page_Load after the node is found, because
		/// lnkInheritance_Click runs later in the same request and reads it to pick which links to
		/// show.
		/// </summary>
		protected bool inheritsPermissions = false;
		/// <summary>
		/// Created in Page_Load from tree; all reads and writes of ACL items, user and role
		/// permissions and inheritance go through it.
		/// </summary>
		protected AclProvider aclProv = null;
		protected TreeProvider tree = null;

		protected Button btnRemoveOperator;
	    protected Button btnAddOperator;
		protected TextBox txtUpdate;
		protected Button btnUpdate;
        protected Button btnCancel;
        protected LinkButton lnkInheritance;
        protected LinkButton lnkRestoreInheritance;
        protected LinkButton lnkBreakWithCopy;
        protected LinkButton lnkBreakWithClear;
        protected Label lblInheritanceInfo;
		protected Panel pnlPermissions;
		protected Panel pnlInheritance;
		/// <summary>
		/// Cache of the node's ACL rows, filled lazily by GetACLItems; as a field of the page
		/// instance it lasts for one request only.
		/// </summary>
		protected DataSet aclItemsDataSet;

		protected Label lblHeader;
		protected Label lblInfo;
		protected Label lblUsersRoles;
		protected ListBox lstOperators;
		protected Label lblPermissions;
		protected Label lblFullControl;
		protected Label lblAllow;
		protected Label lblDeny; 
		protected CheckBox chkFullControlAllow;
		protected CheckBox chkFullControlDeny;
		protected Label lblRead;
		protected Label lblModify;
		protected Label lblCreate;
		protected Label lblDelete;
		protected Label lblDestroy;
		protected Label lblExploreTree;
		protected Label lblManagePermissions;
		protected CheckBox chkReadAllow;
		protected CheckBox chkReadDeny;
		protected CheckBox chkModifyAllow;
		protected CheckBox chkModifyDeny;
		protected CheckBox chkCreateAllow;
		protected CheckBox chkCreateDeny;
		protected CheckBox chkDeleteAllow;
		protected CheckBox chkDeleteDeny;
		protected CheckBox chkDestroyAllow;
		protected CheckBox chkDestroyDeny;
		protected CheckBox chkExploreTreeAllow;
		protected CheckBox chkExploreTreeDeny;
		protected CheckBox chkManagePermissionsAllow;
		protected CheckBox chkManagePermissionsDeny;
	    protected Button btnOK;

		#endregion

		
	    #region "Web Form Designer generated code"

		/// <summary>
		/// Wires the Load event and every control event to its handler. The controls must already
		/// exist, so this runs during initialization, before any postback event is raised.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += this.Page_Load;
			lstOperators.SelectedIndexChanged += this.lstOperators_SelectedIndexChanged;
			btnOK.Click += this.btnOK_Click;
            btnUpdate.Click += this.btnUpdate_Click;
            btnRemoveOperator.Click += this.btnRemoveOperator_Click;
            lnkInheritance.Click += this.lnkInheritance_Click;
            btnCancel.Click += this.btnCancel_Click;
            lnkBreakWithCopy.Click += this.lnkBreakWithCopy_Click;
            lnkBreakWithClear.Click += this.lnkBreakWithClear_Click;
            lnkRestoreInheritance.Click += this.lnkRestoreInheritance_Click;
            chkFullControlAllow.CheckedChanged += this.chkFullControlAllow_CheckedChanged;
            chkFullControlDeny.CheckedChanged += this.chkFullControlDeny_CheckedChanged;
            chkReadAllow.CheckedChanged += this.chkReadAllow_CheckedChanged;
            chkModifyAllow.CheckedChanged += this.chkModifyAllow_CheckedChanged;
            chkCreateAllow.CheckedChanged += this.chkCreateAllow_CheckedChanged;
            chkDeleteAllow.CheckedChanged += this.chkDeleteAllow_CheckedChanged;
            chkDestroyAllow.CheckedChanged += this.chkDestroyAllow_CheckedChanged;
            chkExploreTreeAllow.CheckedChanged += this.chkExploreTreeAllow_CheckedChanged;
            chkManagePermissionsAllow.CheckedChanged += this.chkManagePermissionsAllow_CheckedChanged;
            chkReadDeny.CheckedChanged += this.chkReadDeny_CheckedChanged;
            chkModifyDeny.CheckedChanged += this.chkModifyDeny_CheckedChanged;
            chkCreateDeny.CheckedChanged += this.chkCreateDeny_CheckedChanged;
            chkDeleteDeny.CheckedChanged += this.chkDeleteDeny_CheckedChanged;
            chkDestroyDeny.CheckedChanged += this.chkDestroyDeny_CheckedChanged;
            chkExploreTreeDeny.CheckedChanged += this.chkExploreTreeDeny_CheckedChanged;
            chkManagePermissionsDeny.CheckedChanged += this.chkManagePermissionsDeny_CheckedChanged;
            
		}

	    private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		#endregion


		private void Page_Load(object sender, EventArgs e)
		{
			Functions.RedirectExpressEdition("CMSDesk.DocumentPermissions");

			lblInfo.Text = "";
			// Wrapping the query value in "" turns a missing value (null) into an empty string, so
			// the later comparisons with "" and "/" never meet null.
			string culture = "" + Request.QueryString["culture"] + "";
			idpath = "" + Request.QueryString["idpath"] + "";			
			tree = Functions.GetTreeProvider();
			aclProv = new AclProvider(tree);

			// Get the preferred culture code from query
			if (("" + culture + "") != "")
			{				
				// Ensure the preferred culture code
				Session["CMSPreferredCulture"] = culture;
			}

			// The referring URL is kept in view state only on the first request and only when a
			// returnback query value is present, so that it survives later postbacks.
			if (!IsPostBack && ("" + Request.QueryString["returnback"] + "") != "" && Request.UrlReferrer != null)
			{
				ViewState["returnback"] = Request.UrlReferrer.ToString();
			}

			// Localized captions are set only on the first request; view state carries them
			// through postbacks.
			if (!IsPostBack)
			{
				// Header
				lblHeader.Text = ResMan.GetString("DocumentPermissions.Header");
				lblUsersRoles.Text = ResMan.GetString("DocumentPermissions.UsersRoles");
				lblPermissions.Text = ResMan.GetString("DocumentPermissions.Permissions");
				lblAllow.Text = ResMan.GetString("DocumentPermissions.Allow");
				lblDeny.Text = ResMan.GetString("DocumentPermissions.Deny");

				// Operator permissions
				lblFullControl.Text = ResMan.GetString("DocumentPermissions.FullControl");
				lblRead.Text = ResMan.GetString("DocumentPermissions.Read");
				lblModify.Text = ResMan.GetString("DocumentPermissions.Modify");
				lblCreate.Text = ResMan.GetString("DocumentPermissions.Create");
				lblDelete.Text = ResMan.GetString("DocumentPermissions.Delete");
				lblDestroy.Text = ResMan.GetString("DocumentPermissions.Destroy");
				lblExploreTree.Text = ResMan.GetString("DocumentPermissions.ExploreTree");
				lblManagePermissions.Text = ResMan.GetString("DocumentPermissions.ManagePermissions");

				// Buttons
				btnOK.Text = ResMan.GetString("DocumentPermissions.OK");
				btnAddOperator.Text = ResMan.GetString("DocumentPermissions.AddOperator");
				btnRemoveOperator.Text = ResMan.GetString("DocumentPermissions.RemoveOperator");
				lnkBreakWithClear.Text = ResMan.GetString("DocumentPermissions.BreakWithClear");
				lnkBreakWithCopy.Text = ResMan.GetString("DocumentPermissions.BreakWithCopy");
				lnkRestoreInheritance.Text = ResMan.GetString("DocumentPermissions.RestoreInheritance");
				btnCancel.Text = ResMan.GetString("DocumentPermissions.Cancel");
				lnkInheritance.Text = ResMan.GetString("DocumentPermissions.Inheritance");
			}
			

			// The root path "/" is looked up directly by exact path, skipping the culture-aware
			// lookup used for every other path.
			if (idpath == "/")
			{
				node = tree.SelectSingleNode("/", TreePathTypeEnum.ExactPath);
			}
			else
			{
				node = Functions.GetNodeByIDPathAndCulture(idpath, culture);
				// No version of the node exists in the requested culture, so the user is sent to
				// NewCultureVersion.aspx. The exact-path lookup here only supplies the alias path
				// for that URL, which is empty when even that lookup finds nothing.
				if (node == null)
				{
					node = tree.SelectSingleNode(idpath, TreePathTypeEnum.ExactPath);
					Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + (node != null ? Convert.ToString(node.GetValue("aliaspath")) : "") + "&culture=" + culture);
					return;
				}
				// From here on idpath holds the node's stored ID path, and all later ACL calls use
				// it.
				idpath = Convert.ToString(node.GetValue("idpath")); 
			}

			// Check permissions if user is authorized to modify permissions
			if (!Functions.IsAuthorizedPerResource("CMS.Content", "ModifyPermissions") && !Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.ExactPath, NodePermissionsEnum.ModifyPermissions))
			{
				// Either the resource-level ModifyPermissions right on CMS.Content or the
				// node-level ModifyPermissions right is enough; with neither, the user is
				// redirected and nothing below runs.
				Functions.RedirectToAccessDenied(idpath, "Modify permissions (documentpermissions.aspx)");
				return;
			}

			// On postbacks the operator list and checkbox states come back from view state, and
			// the event handlers reload them where needed.
			if (!IsPostBack)
			{
				// Load contents
				LoadOperators();
			}

			// Check if inherits permissions
			inheritsPermissions = aclProv.DoesNodeInheritPermissions(idpath, TreePathTypeEnum.ExactPath);

			if (inheritsPermissions)
			{
				lblInheritanceInfo.Text = ResMan.GetString("DocumentPermissions.InheritsInfo.Inherits");
			}
			else
			{
				lblInheritanceInfo.Text = ResMan.GetString("DocumentPermissions.InheritsInfo.DoesNotInherit");
			}

			// Clicking Add runs the client function AddOperator with the node's idpath, rather
			// than a server-side handler.
			btnAddOperator.Attributes.Add("onclick", "javascript:AddOperator('" + idpath + "');");
			
			// A property change on txtUpdate, such as script writing a value into it, posts back
			// as if btnUpdate were clicked, and btnUpdate_Click then reloads the operator list.
			txtUpdate.Attributes.Add("onpropertychange", Page.GetPostBackEventReference(btnUpdate));

			// The root has no ancestor to inherit from, so the inheritance link is hidden there.
			if (idpath == "/")
			{
                lnkInheritance.Visible = false;
			}
		}


		#region "Operator handling methods"

        /// <summary>
        /// Rebuilds lstOperators from the ACL rows, adding one item per operator with OperatorName
        /// as text and Operator as value, then selects and displays the first item. Only
        /// consecutive rows with the same Operator are merged: operators A, A, B give two items,
        /// while A, B, A would give three. The list therefore relies on all rows for one operator
        /// arriving together. With no rows the list stays empty and the checkboxes keep their
        /// previous state.
        /// </summary>
        private void LoadOperators()
		{
            DataSet ds = null;
            DataRow dr = null;
            string lastRow = "";

            // Load the operator items
            lstOperators.Items.Clear();

            ds = GetACLItems();

            if (ds != null && ds.Tables.Count > 0)
            {
                foreach (DataRow tmpDr in ds.Tables[0].Rows)
                {
                    dr = tmpDr;
                    if (Convert.ToString(dr["Operator"]) != lastRow)
                    {
                        lastRow = Convert.ToString(dr["Operator"]);
                        lstOperators.Items.Add(new ListItem(Convert.ToString(dr["OperatorName"]), Convert.ToString(dr["Operator"])));
                    }
                }
            }

            // Select the first item in the list
            if (lstOperators.Items.Count > 0)
            {
                lstOperators.SelectedIndex = 0;
                DisplayOperatorPermissions(lstOperators.SelectedValue);
            }
		}


        /// <summary>
        /// Queries aclProv only on the first call in a request; every later call in the same
        /// request returns the same DataSet without querying again.
        /// </summary>
        private DataSet GetACLItems()
		{
            if (aclItemsDataSet == null)
            {
                aclItemsDataSet = aclProv.GetACLItems(idpath, TreePathTypeEnum.ExactPath);
            }

            return aclItemsDataSet;
		}


		/// <summary>
		/// Shows one operator's effective permissions on the node in two passes. Rows owned by
		/// other nodes count as inherited, and rows owned by this node count as native.
		/// </summary>
		private void DisplayOperatorPermissions(string operatorID)
		{
            bool notEditable = false;
            bool editable = false;

            // Reset the ACL (enable the ACL checkboxes)
            ResetPermissions();

            DataSet permissionDS = GetACLItems();

			DataRow[] dr = null;
			int i = 0;
			int allowed = 0;
			int denied = 0;

			if (permissionDS != null && permissionDS.Tables.Count > 0)
			{
				//get permissions inherited from ancestor
				dr = permissionDS.Tables[0].Select(" Operator = '" + operatorID + "' AND OwnerNodeID <> '" + Convert.ToInt32(node.GetValue("NodeID")) + "' ");
                // Each inherited row ORs its bits into Checked and removes Enabled for those bits,
                // so an inherited allow or deny shows checked and cannot be edited. Across several
                // rows the union of their bits ends up locked: allowed masks 1 and 4 from two
                // ancestors leave both matching boxes checked and disabled.
                for (i = 0; i <= dr.GetUpperBound(0); i++)
                {
                    notEditable = true;
                    allowed = Convert.ToInt32(dr[i]["Allowed"]);
                    denied = Convert.ToInt32(dr[i]["Denied"]);

                    chkReadAllow.Checked = chkReadAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.Read);
                    chkReadAllow.Enabled = chkReadAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.Read);
                    chkModifyAllow.Checked = chkModifyAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.Modify);
                    chkModifyAllow.Enabled = chkModifyAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.Modify);
                    chkCreateAllow.Checked = chkCreateAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.Create);
                    chkCreateAllow.Enabled = chkCreateAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.Create);
                    chkDeleteAllow.Checked = chkDeleteAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.Delete);
                    chkDeleteAllow.Enabled = chkDeleteAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.Delete);
                    chkDestroyAllow.Checked = chkDestroyAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.Destroy);
                    chkDestroyAllow.Enabled = chkDestroyAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.Destroy);
                    chkExploreTreeAllow.Checked = chkExploreTreeAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.ExploreTree);
                    chkExploreTreeAllow.Enabled = chkExploreTreeAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.ExploreTree);
                    chkManagePermissionsAllow.Checked = chkManagePermissionsAllow.Checked | this.IsPermissionTrue(allowed, NodePermissionsEnum.ModifyPermissions);
                    chkManagePermissionsAllow.Enabled = chkManagePermissionsAllow.Enabled & !this.IsPermissionTrue(allowed, NodePermissionsEnum.ModifyPermissions);

                    chkReadDeny.Checked = chkReadDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.Read);
                    chkReadDeny.Enabled = chkReadDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.Read);
                    chkModifyDeny.Checked = chkModifyDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.Modify);
                    chkModifyDeny.Enabled = chkModifyDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.Modify);
                    chkCreateDeny.Checked = chkCreateDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.Create);
                    chkCreateDeny.Enabled = chkCreateDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.Create);
                    chkDeleteDeny.Checked = chkDeleteDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.Delete);
                    chkDeleteDeny.Enabled = chkDeleteDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.Delete);
                    chkDestroyDeny.Checked = chkDestroyDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.Destroy);
                    chkDestroyDeny.Enabled = chkDestroyDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.Destroy);
                    chkExploreTreeDeny.Checked = chkExploreTreeDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.ExploreTree);
                    chkExploreTreeDeny.Enabled = chkExploreTreeDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.ExploreTree);
                    chkManagePermissionsDeny.Checked = chkManagePermissionsDeny.Checked | this.IsPermissionTrue(denied, NodePermissionsEnum.ModifyPermissions);
                    chkManagePermissionsDeny.Enabled = chkManagePermissionsDeny.Enabled & !this.IsPermissionTrue(denied, NodePermissionsEnum.ModifyPermissions);
                }

				//get permissions of this node
                dr = permissionDS.Tables[0].Select(" Operator = '" + operatorID + "' AND OwnerNodeID = '" + Convert.ToInt32(node.GetValue("NodeID")) + "' ");
                // Native rows only ever turn boxes on. A bit that is also inherited stays checked
                // and disabled, while a native-only bit is checked but stays enabled, which is
                // what lets btnOK_Click save it again.
                for (i = 0; i <= dr.GetUpperBound(0); i++)
                {
                    editable = true;
                    allowed = Convert.ToInt32(dr[i]["Allowed"]);
                    denied = Convert.ToInt32(dr[i]["Denied"]);

                    SetCheckBoxWithNativePermission(chkReadAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.Read));
                    SetCheckBoxWithNativePermission(chkModifyAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.Modify));
                    SetCheckBoxWithNativePermission(chkCreateAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.Create));
                    SetCheckBoxWithNativePermission(chkDeleteAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.Delete));
                    SetCheckBoxWithNativePermission(chkDestroyAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.Destroy));
                    SetCheckBoxWithNativePermission(chkExploreTreeAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.ExploreTree));
                    SetCheckBoxWithNativePermission(chkManagePermissionsAllow, this.IsPermissionTrue(allowed, NodePermissionsEnum.ModifyPermissions));

                    SetCheckBoxWithNativePermission(chkReadDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.Read));
                    SetCheckBoxWithNativePermission(chkModifyDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.Modify));
                    SetCheckBoxWithNativePermission(chkCreateDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.Create));
                    SetCheckBoxWithNativePermission(chkDeleteDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.Delete));
                    SetCheckBoxWithNativePermission(chkDestroyDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.Destroy));
                    SetCheckBoxWithNativePermission(chkExploreTreeDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.ExploreTree));
                    SetCheckBoxWithNativePermission(chkManagePermissionsDeny, this.IsPermissionTrue(denied, NodePermissionsEnum.ModifyPermissions));
                }
            }

			// Check if the operator has any native permissions
            btnRemoveOperator.Enabled = !notEditable & editable;

			// Check if the operator has all permissions on
			CheckFullControlBox();
		}


		/// <summary>
		/// Returns if concrete permission is or isn't enabled.
		/// </summary>
		/// <param name="permissionValue">Permission value to check</param>
		/// <param name="permission">Permission to check for. This value represents the index of the bit to check</param>
		protected bool IsPermissionTrue(int permissionValue, NodePermissionsEnum permission)
		{
			// Get the value of concrete permission bit (bit at the index 'permission')
			return (permissionValue >> Convert.ToInt32(permission)) % 2 == 1;
		}


		/// <summary>
		/// Checks the checkbox control if the given value is true.
		/// </summary>
		/// <param name="chkBox">Checkbox control to be set true if the value is true</param>
		/// <param name="value">Value to set the checkbox</param>
		protected void SetCheckBoxWithNativePermission(CheckBox chkBox, bool value)
		{
			// A false value leaves the box as it is and never unchecks it, so bits already set
			// from inherited rows survive.
			if (value)
			{
				chkBox.Checked = value;
			}
		}


		/// <summary>
		/// Returns value of the permission enabled by checkbox.
		/// </summary>
		/// <param name="chkBox">Checkbox control that is checked when the value should be returned</param>
		/// <param name="permission">Permission to check. This value represents the value of the bit to return</param>
		protected int GetCheckBoxValue(CheckBox chkBox, NodePermissionsEnum permission)
		{
			// Disabled boxes, which DisplayOperatorPermissions uses for inherited bits, count as
			// 0, so only bits that are editable on this node are written back.
			if (chkBox.Enabled && chkBox.Checked)
			{
				// Math.Pow yields a double that is converted back to int. For a permission whose
				// numeric value is 3 this returns 8, the mask with only that bit set.
				return Convert.ToInt32(Math.Pow(2, Convert.ToInt32(permission)));
			}
			return 0;
		}

		#endregion


		#region "Events"

	    /// <summary>
	    /// Redraws the checkboxes for the newly selected operator; ResetPermissions inside
	    /// DisplayOperatorPermissions discards any unsaved edits made for the previous one.
	    /// </summary>
	    protected void lstOperators_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (lstOperators.SelectedItem != null)
			{
				DisplayOperatorPermissions(lstOperators.SelectedValue);
			}
		}


		private void btnOK_Click(object sender, EventArgs e)
		{
            int denied = 0;
            int allowed = 0;
            string operatorID = null;

            // Check if there's any item selected
            if (lstOperators.SelectedItem == null)
            {
                return;
            }

            operatorID = lstOperators.SelectedValue;

            // Each enabled, checked box adds its single-bit value, and since every permission
            // appears once, the sum equals a bitwise OR. If Read and Create had numeric values 0
            // and 2, allowing both would give 1 + 4 = 5.
            allowed = allowed + GetCheckBoxValue(chkReadAllow, NodePermissionsEnum.Read);
            allowed = allowed + GetCheckBoxValue(chkModifyAllow, NodePermissionsEnum.Modify);
            allowed = allowed + GetCheckBoxValue(chkCreateAllow, NodePermissionsEnum.Create);
            allowed = allowed + GetCheckBoxValue(chkDeleteAllow, NodePermissionsEnum.Delete);
            allowed = allowed + GetCheckBoxValue(chkDestroyAllow, NodePermissionsEnum.Destroy);
            allowed = allowed + GetCheckBoxValue(chkExploreTreeAllow, NodePermissionsEnum.ExploreTree);
            allowed = allowed + GetCheckBoxValue(chkManagePermissionsAllow, NodePermissionsEnum.ModifyPermissions);

            denied = denied + this.GetCheckBoxValue(chkReadDeny, NodePermissionsEnum.Read);
            denied = denied + this.GetCheckBoxValue(chkModifyDeny, NodePermissionsEnum.Modify);
            denied = denied + this.GetCheckBoxValue(chkCreateDeny, NodePermissionsEnum.Create);
            denied = denied + this.GetCheckBoxValue(chkDeleteDeny, NodePermissionsEnum.Delete);
            denied = denied + this.GetCheckBoxValue(chkDestroyDeny, NodePermissionsEnum.Destroy);
            denied = denied + this.GetCheckBoxValue(chkExploreTreeDeny, NodePermissionsEnum.ExploreTree);
            denied = denied + this.GetCheckBoxValue(chkManagePermissionsDeny, NodePermissionsEnum.ModifyPermissions);

            // Set user/role permissions
            if (operatorID.StartsWith("U"))
            {
                // List values carry a one-character prefix before a numeric ID. "U" selects the
                // user call and any other prefix the role call; int.Parse throws FormatException
                // if the rest is not a whole number.
                aclProv.SetUserPermissions(idpath, TreePathTypeEnum.ExactPath, allowed, denied, int.Parse(operatorID.Substring(1)));
            }
            else
            {
                aclProv.SetRolePermissions(idpath, TreePathTypeEnum.ExactPath, allowed, denied, int.Parse(operatorID.Substring(1)));
            }

            // The checkboxes are not reloaded after saving, so they still show what was submitted.
            lblInfo.Text = ResMan.GetString("DocumentPermissions.ChangesSaved");
		}


		/// <summary>
		/// Reached through the onpropertychange postback on txtUpdate set up in Page_Load. It
		/// re-reads the ACL rows and rebuilds the list, selecting the first operator again.
		/// </summary>
		private void btnUpdate_Click(object sender, EventArgs e)
		{
			// Reload the operators
			LoadOperators();
		}


		private void btnRemoveOperator_Click(object sender, EventArgs e)
		{
            // Check if there's any item selected
            if (lstOperators.SelectedItem == null)
            {
                return;
            }

		    string operatorID = lstOperators.SelectedValue;

            // Remove permissions
            if (operatorID.StartsWith("U"))
            {
                // Uses the same prefix rule as btnOK_Click to choose between removing a user and
                // removing a role.
                aclProv.RemoveUser(idpath, TreePathTypeEnum.ExactPath, int.Parse(operatorID.Substring(1)));
            }
            else
            {
                aclProv.RemoveRole(idpath, TreePathTypeEnum.ExactPath, int.Parse(operatorID.Substring(1)));
            }

            // Rebuilding afterwards drops the removed operator from the list and selects the first
            // remaining one.
            LoadOperators();
		}

		#endregion


		
		#region "Control manipulation methods"

		/// <summary>
		/// Returns all fourteen allow and deny boxes to enabled and unchecked before an operator's
		/// rows are applied. The two full-control boxes are not touched here; CheckFullControlBox
		/// recomputes them.
		/// </summary>
		protected void ResetPermissions()
		{
			// Reset Allow and Deny checkboxes
			ResetCheckBox(chkReadAllow);
			ResetCheckBox(chkReadDeny);
			ResetCheckBox(chkCreateAllow);
			ResetCheckBox(chkCreateDeny);
			ResetCheckBox(chkModifyAllow);
			ResetCheckBox(chkModifyDeny);
			ResetCheckBox(chkDeleteAllow);
			ResetCheckBox(chkDeleteDeny);
			ResetCheckBox(chkDestroyAllow);
			ResetCheckBox(chkDestroyDeny);
			ResetCheckBox(chkExploreTreeAllow);
			ResetCheckBox(chkExploreTreeDeny);
			ResetCheckBox(chkManagePermissionsAllow);
			ResetCheckBox(chkManagePermissionsDeny);
		}


		/// <summary>
		/// Resets checkbox to enabled and unchecked state
		/// </summary>
		/// <param name="chkBox">Checkbox for reset</param>
		protected void ResetCheckBox(CheckBox chkBox)
		{
			chkBox.Enabled = true;
			chkBox.Checked = false;
		}

		#endregion

		#region "Inheritance events"

		/// <summary>
		/// Swaps to the inheritance panel. It offers the two break links when the node inherits and
		/// the restore link when it does not, using inheritsPermissions as computed in this
		/// request's Page_Load.
		/// </summary>
		private void lnkInheritance_Click(object sender, EventArgs e)
		{
			pnlPermissions.Visible = false;
			pnlInheritance.Visible = true;

			if (inheritsPermissions)
			{
				lnkBreakWithClear.Visible = true;
				lnkBreakWithCopy.Visible = true;
				lnkRestoreInheritance.Visible = false;
			}
			else
			{
				lnkBreakWithClear.Visible = false;
				lnkBreakWithCopy.Visible = false;
				lnkRestoreInheritance.Visible = true;
			}
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			SwitchBackToPermissionsMode();
		}


		/// <summary>
		/// Only toggles panel visibility; it reloads no data.
		/// </summary>
		private void SwitchBackToPermissionsMode()
		{
			pnlPermissions.Visible = true;
			pnlInheritance.Visible = false;
		}


		/// <summary>
		/// Passes true as the last argument, the only difference from lnkBreakWithClear_Click. The
		/// label is set again because Page_Load filled it from the state before the change, and
		/// LoadOperators then shows the rows as they are after it.
		/// </summary>
		private void lnkBreakWithCopy_Click(object sender, EventArgs e)
		{
			aclProv.BreakInherintance(idpath, TreePathTypeEnum.ExactPath, true);
			lblInheritanceInfo.Text = ResMan.GetString("DocumentPermissions.InheritsInfo.DoesNotInherit");
			SwitchBackToPermissionsMode();
			LoadOperators();
		}

		/// <summary>
		/// Same sequence as lnkBreakWithCopy_Click, but passes false as the last argument.
		/// </summary>
		private void lnkBreakWithClear_Click(object sender, EventArgs e)
		{
			aclProv.BreakInherintance(idpath, TreePathTypeEnum.ExactPath, false);
			lblInheritanceInfo.Text = ResMan.GetString("DocumentPermissions.InheritsInfo.DoesNotInherit");
			SwitchBackToPermissionsMode();
			LoadOperators();
		}


		/// <summary>
		/// Sets the label to the inheriting text after the change, since Page_Load's text reflects
		/// the earlier state, then reloads the operators so the list matches the node's rows after
		/// the change.
		/// </summary>
		private void lnkRestoreInheritance_Click(object sender, EventArgs e)
		{
			aclProv.RestoreInheritance(idpath, TreePathTypeEnum.ExactPath);
			lblInheritanceInfo.Text = ResMan.GetString("DocumentPermissions.InheritsInfo.Inherits");
			SwitchBackToPermissionsMode();
			LoadOperators();
		}

		#endregion


		#region "Campare permissions events"

		/// <summary>
		/// Copies the full-control state onto every enabled allow box. Setting Checked from code
		/// does not raise CheckedChanged, so the per-permission handlers do not run in response.
		/// </summary>
		private void chkFullControlAllow_CheckedChanged(object sender, EventArgs e)
		{
			CheckEnabledCheckbox(chkReadAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkCreateAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkModifyAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkDeleteAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkDestroyAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkExploreTreeAllow, chkFullControlAllow.Checked);
			CheckEnabledCheckbox(chkManagePermissionsAllow, chkFullControlAllow.Checked);
		}


		/// <summary>
		/// Disabled boxes hold inherited bits and are skipped, so an inherited state is never
		/// overwritten here.
		/// </summary>
		protected void CheckEnabledCheckbox(CheckBox chkBox, bool checkedIdent)
		{
			if (chkBox.Enabled)
			{
				chkBox.Checked = checkedIdent;
			}
		}


		/// <summary>
		/// Mirrors the allow-side handler, applied to the seven deny boxes.
		/// </summary>
		private void chkFullControlDeny_CheckedChanged(object sender, EventArgs e)
		{
			CheckEnabledCheckbox(chkReadDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkCreateDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkModifyDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkDeleteDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkDestroyDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkExploreTreeDeny, chkFullControlDeny.Checked);
			CheckEnabledCheckbox(chkManagePermissionsDeny, chkFullControlDeny.Checked);
		}


		/// <summary>
		/// Each per-permission handler clears the matching full-control box when its own box is
		/// unchecked. CheckFullControlBox then recomputes both full-control boxes from all seven
		/// boxes of each column.
		/// </summary>
		private void chkReadAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkReadAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkModifyAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkModifyAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkCreateAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkCreateAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkDeleteAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkDeleteAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkDestroyAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkDestroyAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}

		private void chkExploreTreeAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkExploreTreeAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}

		private void chkManagePermissionsAllow_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkManagePermissionsAllow.Checked)
			{
				chkFullControlAllow.Checked = false;
			}
			CheckFullControlBox();
		}


		/// <summary>
		/// The deny-side handlers mirror the allow-side ones, clearing chkFullControlDeny instead
		/// of chkFullControlAllow.
		/// </summary>
		private void chkReadDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkReadDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkModifyDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkModifyDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkCreateDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkCreateDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkDeleteDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkDeleteDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkDestroyDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkDestroyDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkExploreTreeDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkExploreTreeDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}


		private void chkManagePermissionsDeny_CheckedChanged(object sender, EventArgs e)
		{
			if (!chkManagePermissionsDeny.Checked)
			{
				chkFullControlDeny.Checked = false;
			}
			CheckFullControlBox();
		}

		#endregion


		#region "Compare controls methods"

		/// <summary>
		/// Checks full control boxes if all permissions are checked or unchecks full control boxes if some permissions are unchecked
		/// </summary>
		private void CheckFullControlBox()
		{
			// A full-control box ends up checked only when all seven boxes of its column are
			// checked, whether they are enabled or not; six checked allow boxes leave
			// chkFullControlAllow unchecked.
			chkFullControlAllow.Checked = chkReadAllow.Checked && chkModifyAllow.Checked && chkCreateAllow.Checked && chkDeleteAllow.Checked && chkDestroyAllow.Checked && chkExploreTreeAllow.Checked && chkManagePermissionsAllow.Checked;
			chkFullControlDeny.Checked = chkReadDeny.Checked && chkModifyDeny.Checked && chkCreateDeny.Checked && chkDeleteDeny.Checked && chkDestroyDeny.Checked && chkExploreTreeDeny.Checked && chkManagePermissionsDeny.Checked;
		}

		#endregion

        /// <summary>
        /// Wires the handlers before base.OnInit raises the Init event, so they are attached before
        /// Load runs and before any postback event is raised.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);

        }
	}
}
