/*
 * Lists the relationships in which the current document appears on either side, in a grid with a
 * delete button on each row and a button that opens the editor for a new relationship. Page_Load
 * resolves the document from the idpath query value and switches to its culture variant when
 * multilingual support is on. It then checks Read access, filters the grid by the node ID and uses
 * Modify access to decide whether deletes may run. Row binding and DeleteItem both read the
 * deleteAllowed flag that Page_Load sets, so they depend on Page_Load running first on each
 * request, which it does before postback events.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	///	shows node relationships
	/// </summary>
	public class Relationships : System.Web.UI.Page
	{
        protected string editHint = null;
        /// <summary>
        /// Localized tooltip that row binding sets as the title of every delete button.
        /// </summary>
        protected string deleteHint = null;
        protected System.Web.UI.WebControls.Button btnAddRelationship;
        /// <summary>
        /// Node ID of the resolved document, set on every load and used both for the grid filter
        /// and for the add-relationship link.
        /// </summary>
        protected int nodeID;
        protected string idpath;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.ImageButton btnDelete;
        protected QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Literal ltlScript;
        /// <summary>
        /// Set on each load from the user's Modify rights and false until then, so if Page_Load
        /// returns early, row binding offers no delete and DeleteItem does nothing.
        /// </summary>
        protected bool deleteAllowed = false;
        private object designerPlaceholderDeclaration;


		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
			// display "Page not avalilable in EXPRESS edition" message if needed
			Functions.RedirectExpressEdition("CMSDesk.Relationships");

            // Concatenating with "" turns a missing query value into an empty string instead of
            // null.
            idpath = "" + Request.QueryString["idpath"];
			string culture = "" + Request.QueryString["culture"];

							
			if ((("" + culture) != ""))
			{
				// Save the culture to session
				this.Page.Session["CMSPreferredCulture"] = culture;
            }

            TreeProvider tree = null;
			TreeNode node = null;
			tree = Functions.GetTreeProvider();
			// The idpath query value is treated as an item-ID path; if no document matches, the
			// grid is hidden and nothing else is set up.
			node = tree.SelectSingleNode(idpath, TreePathTypeEnum.ItemID);
			if (node == null)
			{
				QueryDataGrid1.Visible = false;
				return;
			}


			// This runs only with multilingual support on and a culture given. The alias path is
			// stripped of its culture part and prefixed with the requested one, so a stripped path
			// "/News" with culture "de-DE" looks up "/de-DE/News".
			if ((Functions.UseMultilingualSupport() && (("" + culture) != "")))
			{				
				// if CMS support more languages, we must read correct document based on culture
                string aliasPath = Convert.ToString(node.GetValue("AliasPath"));
				node = tree.SelectSingleNode(("/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath)), TreePathTypeEnum.AliasPath);
						
				if (node == null)
				{
                    // No variant exists in that culture yet, so the user is sent to the page that
                    // creates one, with the original idpath, the alias path and the culture.
                    Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + aliasPath + "&culture=" + culture);
					return;
				}
                // From here on, the culture variant's idpath drives the permission checks.
                idpath = Convert.ToString(node.GetValue("idpath"));
			}

			// save the idpath to viewstate of the page
            ViewState["idpath"] = idpath;

            // Either resource-wide Read on content or Read on this node is enough; the user is
            // redirected only when both checks fail.
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.ItemID, NodePermissionsEnum.Read)))
            {
                // redirect page to page informing about access denied, should be called each time permissions denied to particular page
                Functions.RedirectToAccessDenied(idpath, "Read (properties.aspx)");
                return;
            }

            nodeID = Convert.ToInt32(node.GetValue("NodeID"));

            // Matches rows where the document is the left or the right node; for example, node 42
            // gives LeftNodeID = '42' OR RightNodeID = '42'.
            this.QueryDataGrid1.WhereCondition = " LeftNodeID = '" + nodeID.ToString() + "' OR RightNodeID = '" + nodeID.ToString() + "' ";

            // Localize grid
			editHint = ResMan.GetString("Relationships.EditHint");
			deleteHint = ResMan.GetString("Relationships.DeleteHint");

			// The header indexes assume the grid's columns are ordered action, left node,
			// relationship name, right node.
			this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("Relationships.Action");
			this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("Relationships.LeftNodeDisplayName");
			this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("Relationships.RelationshipDisplayName");
			this.QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("Relationships.RightNodeDisplayName");
            this.btnAddRelationship.Text = ResMan.GetString("Relationships.btnAddRelationship");
            

            // The same either-or rule applies to Modify, and the hidden confirmationText field
            // gets the denial text or the delete confirmation text to match the outcome.
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Modify") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.ItemID, NodePermissionsEnum.Modify)))
            {
                // add javascript message shown when trying to delete relationship
                this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("Relationships.DeleteDenied") + "\">";
                deleteAllowed = false;
            }
            else
            {
                // add javascript confirm message when trying to delete relationship
                this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("Relationships.ConfirmDelete") + "\">";
                deleteAllowed = true;
            }

            lblHeader.Text = ResMan.GetString("Relationships.Header");
		}

		#endregion
		
		#region "Operative methods"

		/// <summary>
		///removes the pair from the list
		/// </summary>
		public void DeleteItem(Object sender, DataGridCommandEventArgs e)
		{
			// Page_Load runs before this postback handler and recomputes the flag, so a user
			// without Modify rights on this request cannot delete.
			if (!deleteAllowed)
			{
				return;
			}

			// The command argument holds three comma-separated integers: left node, right node and
			// relationship name ID. For example, "12,34,5" gives 12, 34 and 5; fewer parts or a
			// non-number throws.
			string upperLowerIDs = Convert.ToString(e.CommandArgument);
			string[] splittedIDs = upperLowerIDs.Split(new char[] {','});
			int leftNodeID = 0;
			int rightNodeID = 0; 
			int relationshipNameID = 0;

			leftNodeID = int.Parse(splittedIDs[0]);
			rightNodeID = int.Parse(splittedIDs[1]);
			relationshipNameID = int.Parse(splittedIDs[2]);

			GeneralConnection cn = Functions.GetTreeProvider().Connection;

            // Each row holds one parameter, with the name in column 0 and the value in column 1;
            // column 2 is left unset.
            object[,] parameters = new object[3, 3];
            parameters[0, 0] = "@LeftNodeID";
            parameters[0, 1] = leftNodeID;
            parameters[1, 0] = "@RightNodeID";
            parameters[1, 1] = rightNodeID;
            parameters[2, 0] = "@RelationshipNameID";
            parameters[2, 1] = relationshipNameID;

			// delete the row
			cn.ConnectionString = Functions.GetConnectionString();
			cn.ExecuteQuery("CMS.Relationship.Delete", parameters);


            // The change is logged for synchronization against the left node only, and only when
            // that node is not under versioning.
            TreeNode node = Functions.GetTreeProvider().SelectSingleNode(leftNodeID);

            if ((node!= null) && (node.UseVersioning == false))
            {
                // Log synchronization
                CommonMethods.LogSynchronization(null, node, "UPDATEDOC");
            }


			// Redirecting to the same URL reloads the grid without the deleted row and keeps a
			// browser refresh from replaying the delete postback.
			Response.Redirect(this.Page.Request.Url.ToString());
		}

		#endregion

		#region "General methods"

		/// <summary>
		/// Adds confirmation on delete
		/// </summary>
		private void dtg_ItemDataBound(Object sender, DataGridItemEventArgs e)
		{
			ImageButton img = null;
            // Header and footer rows have no delete button, so only data rows are touched.
            if ((e.Item.ItemType == ListItemType.Item) || (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                img = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                if (deleteAllowed)
                {
                    // Returning the result of ConfirmDelete lets the browser cancel the postback;
                    // without rights, the click only calls DeleteDenied.
                    img.Attributes.Add("OnClick", "return ConfirmDelete();");
                }
                else
                {
                    img.Attributes.Add("OnClick", "DeleteDenied();");
                }
				img.Attributes.Add("title", deleteHint);
			}
        }

		/// <summary>
		/// Generates a node link from the dataRow to the Content.Frameset
		/// </summary>
		private static string GetNodeText(object nodeName, object nodeIDPath)
		{
			// Builds a link that opens the node in the content frameset in view mode. For example,
			// the name "Home" and the path "/1/5" give <a
			// href="contentframeset.aspx?expandmode=view&expandidpath=/1/5">Home</a>.
			return "<a href=\"contentframeset.aspx?expandmode=view&expandidpath=" + Convert.ToString(nodeIDPath) + "\">" + Convert.ToString(nodeName) + "</a>";
		}
		
		#endregion

        private void btnAddRelationship_Click(object sender, System.EventArgs e)
        {
            // nodeID is valid here because Page_Load sets it on the same postback before click
            // handlers run.
            Response.Redirect("editrelationship.aspx?mainnodeid=" + nodeID);
        }

		#region Web Form Designer generated code

		/// <summary>
		/// Wires the Load, row-binding and click handlers before the page's Load event fires.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.dtg_ItemDataBound);
			this.btnAddRelationship.Click += new System.EventHandler(this.btnAddRelationship_Click);
		}

		#endregion
    }
}
