/*
 * Lists the roles of the user given by the userid query string and lets an administrator remove
 * them or open a dialog to add more. Page_Load checks Read permission and sets captions and
 * client-side markup. On the first request it also points the grid at the user's roles and puts
 * the user's name into the description. DeleteItem checks Modify permission and removes one
 * user-role link, taking the role ID from the row's command argument. It logs the removal and
 * redirects to the same URL so the list is rebuilt. The item-bound handler adds a confirmation
 * prompt and tooltip to each row's delete button.
 */
using System;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// User administration - Edit user roles.
	/// </summary>
	public class EditUserRoles : Page
	{
		// Current userID
        protected int UserID;
		// Delete hint text
        protected string deleteHint;

		// Labels
		protected System.Web.UI.WebControls.Label lblRolesHeader;
		protected System.Web.UI.WebControls.Literal ltlButtonAddRole;
		protected System.Web.UI.WebControls.ImageButton btnDelete;
		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		protected System.Web.UI.WebControls.Label lblHeader;
		// Grid
		protected Kentico.CMS.CMSControls.QueryDataGrid Querydatagrid1;
		// Buttons
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Literal ltlScript;


		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.Querydatagrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);

		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(object sender, EventArgs e)
		{
			// Verify permissions
			if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.Administration", "Read");
				return;
			}

            // Get UserID from QueryString
            this.UserID = Int32.Parse("" + Request.QueryString["userid"]);

			// Set labels
			lblHeader.Text = ResMan.GetString("EditUserRoles.Header");
			this.Querydatagrid1.Columns[0].HeaderText = ResMan.GetString("EditUserRoles.Delete");
			this.Querydatagrid1.Columns[1].HeaderText = ResMan.GetString("EditUserRoles.Role");
			btnOK.Text = ResMan.GetString("EditUserRoles.OK");

			// Kept in a field because dtg_ItemDataBound reads it later, as the grid binds its
			// rows.
			this.deleteHint = ResMan.GetString("EditUserRoles.DeleteHint");
			// The Add role button is raw HTML that calls the client AddRole function with this
			// user's ID, for example AddRole('12') for user 12.
			ltlButtonAddRole.Text = "<input type=\"button\" value=\"" + ResMan.GetString("EditUserRoles.AddRole") + "\" class=\"FormButton\" onclick=\"javascript:AddRole('" + UserID + "');\">";
			// A hidden input with id confirmationText carries the localized delete prompt into the
			// page for client script.
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("EditUserRoles.ConfirmDelete") + "\">";

            if (!this.Page.IsPostBack)
            {
                // After DeleteItem's redirect the request is no longer a postback, so this block
                // runs again and the grid shows the updated roles.
                this.DisplayRoles();

                DataClass user = new DataClass("cms.user", UserID, Functions.GetTreeProvider().Connection);

                string header = "";
                if (!user.IsEmpty())
                {
                    // The user name is HTML-encoded before being wrapped in bold tags; if no user
                    // is found, the {%username%} placeholder is replaced by an empty string.
                    header = "<b>" + Server.HtmlEncode(Convert.ToString(user.GetValue("UserName"))) + "</b>";
                }

                lblRolesHeader.Text = ResMan.GetString("EditUserRoles.Description").Replace("{%username%}", header);
            }
		}

        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            // Verify permissions
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
                return;
            }

            // Get RoleID
            int roleId = Int32.Parse(Convert.ToString(e.CommandArgument));

            // Create connection object
            GeneralConnection gc = new GeneralConnection();
            string[,] selparams = new string[2, 3];
            selparams[0, 0] = "@RoleID";
            selparams[0, 1] = roleId.ToString(); ;
            selparams[1, 0] = "@UserID";
            selparams[1, 1] = this.UserID.ToString();
            gc.ConnectionString = Functions.GetConnectionString();
            // Removes only this one user-role pair; both IDs are passed as strings.
            gc.ExecuteQuery("CMS.User.RemoveFromRole", selparams);

            string userName = "";
            // The user and role records are loaded after the removal only to build the log text
            // username,rolename; either part is empty when its record is not found.
            DataClass user = new DataClass("cms.user", UserID, gc);
            if (!user.IsEmpty())
            {
                userName = Convert.ToString(user.GetValue("username"));
            }
            string roleName = "";
            DataClass dc = new DataClass("cms.role", roleId, gc);
            if (!dc.IsEmpty())
            {
                roleName = Convert.ToString(dc.GetValue("rolename"));
            }
            Functions.LogEvent("I", "CMS-Administration", "REMOVEUSERFROMROLE", 0, "", userName + "," + roleName);

            // Reload page
            this.Response.Redirect(this.Page.Request.Url.ToString());
        }

		private void DisplayRoles()
		{
            GeneralConnection gc = new GeneralConnection();
            gc.ConnectionString = Functions.GetConnectionString();
            this.Querydatagrid1.GeneralConnection = gc;
            this.Querydatagrid1.QueryName = "CMS.User.GetRoles";
            // The user ID is placed in quotes; for example, user 12 gives the condition UserID =
            // '12'.
            this.Querydatagrid1.WhereCondition = " UserID = '" + UserID + "' ";
		}

		private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			// Retrieve button reference and assign confirmation and tool tip
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
			{
                // Only item and alternating rows carry the delete button. Returning the result of
                // ConfirmDelete from onclick lets the browser cancel the postback when it returns
                // false.
                ImageButton imgButton = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                imgButton.Attributes.Add("OnClick", "return ConfirmDelete();");
                imgButton.Attributes.Add("title", deleteHint);
            }
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			GoBack();
			return;
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			GoBack();
			return;
		}

		private void GoBack()
		{
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " GoBack(); ";
			ltlScript.Text += "</script>";
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
