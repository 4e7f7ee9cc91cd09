/*
 * Shows users in a grid with a search filter and a delete action. Page_Load checks Read permission
 * and sets hint texts, column headers and the hidden confirmation text. On every request it also
 * points the grid at the user list query. On a postback the search handler runs after Page_Load,
 * narrows the grid with a WHERE condition over six name and e-mail columns, and reloads it.
 * DeleteItem checks Delete permission and runs a dependency query for the user. It then deletes
 * and logs the record if it exists, and redirects to the same URL.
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
    /// User Administration - User list page.
	/// </summary>
	public partial class UserList : Page
	{
		// Edit hint text
		protected string editHint;
		// Role hint text
		protected string rolesHint;
		// Search controls
		protected Button btnSearch;
		protected TextBox txtFilter;
		// Delete hint text
		protected string deleteHint;

		// Labels
		protected System.Web.UI.WebControls.Label lblHeader;
		// Grid
		protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
        protected Literal ltlConfirmScript;


        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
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

            // Set hint strings
            this.editHint = ResMan.GetString("UserList.EditHint");
            this.rolesHint = ResMan.GetString("UserList.RolesHint");
            this.deleteHint = ResMan.GetString("UserList.DeleteHint");

            this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("UserList.Action");
            this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("UserList.UserName");
            this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("UserList.FullName");
            this.QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("UserList.Email");

            // Set confirmation javascript
            this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("UserList.ConfirmDelete") + "\">";

            // Set labels
            lblHeader.Text = ResMan.GetString("UserList.Header");
            this.btnSearch.Text = ResMan.GetString("UserList.Search");

            // Runs on postbacks too but never touches WhereCondition, so a filter set later in the
            // same request by btnSearch_Click still applies.
            this.DisplayUsers();
        }

        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            // Verify permissions
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.Administration", "Delete");
                return;
            }

            // Get user ID
            int userId = Int32.Parse(Convert.ToString(e.CommandArgument));
            GeneralConnection gc = new GeneralConnection();
            DataClass user = null;
            string userName = "";

            // Create connection object
            gc.ConnectionString = Functions.GetConnectionString();

            object[,] selparams = new object[1, 3];
            selparams[0, 0] = "@UserID";
            selparams[0, 1] = userId;
            // The cms.user.removedependencies query runs before the user record is read, so it
            // runs even when no such user exists.
            gc.ExecuteQuery("cms.user.removedependencies", selparams);

            user = new DataClass("cms.user", userId, gc);
            // Deletion and the log entry happen only for a record that was found; the name is read
            // first because the log needs it after the delete.
            if (!user.IsEmpty())
            {
                userName = Convert.ToString(user.GetValue("username"));
                user.Delete();
                Functions.LogEvent("I", "CMS-Administration", "DELETEUSER", 0, "", userName);
            }

            // Reload page
            this.Response.Redirect(this.Page.Request.Url.ToString());
        }

        private void DisplayUsers()
        {
            GeneralConnection gc = new GeneralConnection();
            gc.ConnectionString = Functions.GetConnectionString();
            this.QueryDataGrid1.GeneralConnection = gc;
            this.QueryDataGrid1.QueryName = "CMS.User.SelectList";
        }

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            // Retrieve button reference and assign confirmation and tool tip
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                // Header and footer rows have no delete button, so only data rows get the
                // confirmation handler and the tooltip.
                ImageButton imgButton = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                imgButton.Attributes.Add("OnClick", "return ConfirmDelete();");
                imgButton.Attributes.Add("title", deleteHint);
            }
        }

        private void btnSearch_Click(object sender, EventArgs e)
        {
            string filter = txtFilter.Text;

            // Null and empty text both take the else branch and clear the filter.
            if ((filter != null) && (("" + filter) != ""))
            {
                // Doubling single quotes keeps the text inside the quoted LIKE patterns; for
                // example, O'Neil becomes '%O''Neil%' in each of the six tests.
                filter = filter.Replace("'", "''");
                string where = "UserName LIKE '%" + filter + "%' OR FirstName LIKE '%" + filter + "%' OR MiddleName LIKE '%" + filter + "%' OR LastName LIKE '%" + filter + "%' OR FullName LIKE '%" + filter + "%' OR Email LIKE '%" + filter + "%' ";
                this.QueryDataGrid1.WhereCondition = where;
            }
            else
            {
                // A null condition drops any earlier filter, so the whole list comes back.
                this.QueryDataGrid1.WhereCondition = null;
            }

            // ReloadData is called because the condition changed after Page_Load had already set
            // up the grid.
            this.QueryDataGrid1.ReloadData();
        }


        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
            this.QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.dtg_ItemDataBound);
            this.btnSearch.Click += new EventHandler(this.btnSearch_Click);
        }
	}
}
