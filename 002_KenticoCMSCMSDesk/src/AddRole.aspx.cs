/*
 * Adds the user named in the userid query string to roles picked from a searchable list. Page_Load
 * checks Read permission, reads the user ID and sets localized captions. The search button fills
 * the list box with roles whose display name contains the typed text. OK checks Modify permission,
 * links the user to each selected role over one open connection, logs each link, and then emits
 * script that closes the window. Both handlers rely on the user ID that Page_Load reads on every
 * request.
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
	/// Role administration - Add user to role to database.
	/// </summary>
	public class AddRole : Page
	{
		// Current userID
        protected int UserID;

		// Labels
		protected System.Web.UI.WebControls.Label lblHeader;
		// Text boxes
		protected System.Web.UI.WebControls.TextBox txtSearch;
		// Buttons
		protected System.Web.UI.WebControls.Button btnSearch;
		protected System.Web.UI.WebControls.ListBox lstItems;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;


		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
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
				// The return keeps the rest of the load from running if the redirect call comes
				// back.
				Functions.RedirectToAccessDenied("CMS.Administration", "Read");
				return;
			}

            // Get UserID from QeryString
            this.UserID = Int32.Parse("" + Request.QueryString["userid"]);

			// Set labels
			lblHeader.Text = ResMan.GetString("AddRole.Header");
			btnSearch.Text = ResMan.GetString("AddRole.SearchButton");
			btnOK.Text = ResMan.GetString("AddRole.OK");
            btnCancel.Text = ResMan.GetString("AddRole.Cancel");
		}

		private void btnSearch_Click(object sender, EventArgs e)
		{
            // Create connection object
            GeneralConnection connection = new GeneralConnection();
            DataSet dataSet = null;

			connection.ConnectionString = Functions.GetConnectionString();
            // Single quotes are doubled so the typed text stays inside the N'...' literal; for
            // example, Editor's gives RoleDisplayName LIKE N'%Editor''s%', and results are ordered
            // by RoleDisplayName.
            dataSet = connection.ExecuteQuery("CMS.Role.SelectList", null, " RoleDisplayName LIKE N'%" + txtSearch.Text.Replace("'", "''") + "%' ", "RoleDisplayName");
            // Each list entry shows RoleDisplayName and carries RoleID as its value, which
            // btnOK_Click later sends as @RoleID.
            lstItems.DataSource = dataSet.Tables[0];
			lstItems.DataTextField = "RoleDisplayName";
			lstItems.DataValueField = "RoleID";
			lstItems.DataBind();
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			// Verify permissions
			if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
			{
				Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
				return;
			}	

			ListItem currentItem = null;

			// Create connection objets
            GeneralConnection connection = new GeneralConnection();			
			// Each row holds a parameter name in column 0 and its value in column 1; the third
			// column is left unset.
			object[,] queryParameters = new object[2, 3];
			queryParameters[0, 0] = "@UserID";
			queryParameters[0, 1] = this.UserID;

			// Create connection object
            connection.ConnectionString = Functions.GetConnectionString();
			// The connection is opened once before the loop and closed after it, so all inserts
			// and lookups share it.
			connection.DataConnection.Open();
			foreach (ListItem currentItem_loopVariable in lstItems.Items)
			{
				currentItem = currentItem_loopVariable;
				if (currentItem.Selected)
				{
					// Execute query
					queryParameters[1, 0] = "@RoleID";
					// Only row 1 is overwritten for each selected entry, while row 0 keeps the
					// user ID, so one array serves every insert.
					queryParameters[1, 1] = currentItem.Value;
					connection.ExecuteQuery("CMS.User.AddToRole", queryParameters);

					string userName = "";
					// The user record is loaded only to get the name for the log text; if it is
					// not found, the entry reads like ",Editors".
					DataClass user = new DataClass("cms.user", UserID, connection);
					if (!user.IsEmpty())
					{
						userName = System.Convert.ToString(user.GetValue("username"));
					}

					Functions.LogEvent("I", "CMS-Administration", "ADDUSERTOROLE", 0, "", userName + "," + currentItem.Text);
				}
			}
			connection.DataConnection.Close();

			// Runs even when nothing was selected, so the window closes without changes.
			CloseWindow();
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			CloseWindow();
			return;
		}

		private void CloseWindow()
		{
			// The script calls the client-side CloseAndRefresh function when the rendered page
			// runs.
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " CloseAndRefresh(); ";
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
