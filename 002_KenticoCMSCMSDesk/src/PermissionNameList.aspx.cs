/*
 * Shows the permission names of one class or one resource in a grid and lets the user delete them,
 * once the user has read rights on CMS.MetaDesigner. Page_Load sets the localized texts and a
 * hidden confirmation text on every request. On the first request it gives the grid its
 * connection, query name and filter. As each data row binds, its delete button gets a confirmation
 * prompt and a tooltip. DeleteItem gets the row ID as the command argument, runs the delete query
 * and redirects to the same URL so the list is rebuilt.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;

using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
	public class PermissionNameList : Page
	{
	#region "Variables"
		
		protected string editHint;
		/// <summary>
		/// Filled on every load; dtg_ItemDataBound uses it as the title of each row's delete
		/// button.
		/// </summary>
		protected string deleteHint;

		protected QueryDataGrid QueryDataGrid1;
		protected Literal ltlConfirmScript;
		protected Label lblHeader;

		// Placeholder declaration required by the Web Form Designer
		private object designerPlaceholderDeclaration;
		
	#endregion


	#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
			QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(dtg_ItemDataBound);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		/// <summary>
		/// Attaches the Load and ItemDataBound handlers before base initialization, so Page_Load is
		/// already subscribed when the Load event fires.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

	#endregion


	#region "Methods"
		
		/// <summary>
		/// Page Load
		/// </summary>
		private void Page_Load(object sender, EventArgs e)
		{
			// Check permissions
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			editHint = ResMan.GetString("PermissionNameList.EditHint");
			deleteHint = ResMan.GetString("PermissionNameList.DeleteHint");

			// Headers are set by position. Column 0 is the action column, and dtg_ItemDataBound
			// looks for the delete button in cell 0.
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("PermissionNameList.Action");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("PermissionNameList.PermissionDisplayName");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("PermissionNameList.PermissionName");

			// Renders a hidden input with id confirmationText that holds the localized delete
			// prompt, for the client-side ConfirmDelete() call on the delete buttons.
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("PermissionNameList.ConfirmDelete") + "\">";

			lblHeader.Text = ResMan.GetString("PermissionNameList.Header");

			// Display Permission Names
			if (!Page.IsPostBack)
			{
				// The grid is configured only on the first request; on postbacks this method does
				// not configure it again.
				DisplayPermissionNames();
			}

		}

		/// <summary>
		/// Delete an item
		/// </summary>
		public void DeleteItem(Object sender, DataGridCommandEventArgs e)
		{
			// Check permissions
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
				return;
			}

			// The command argument must be an integer string, for example "15"; any other text
			// makes int.Parse throw before anything is deleted.
			int itemID = int.Parse(Convert.ToString(e.CommandArgument));

			// Delete the item
			GeneralConnection connection = new GeneralConnection();
			
			// Each row of this array is one parameter: column 0 holds its name and column 1 its
			// value. Column 2 is left unset here.
			string[,] pars = new string[1, 3];
			pars[0, 0] = "@ID";
			pars[0, 1] = itemID.ToString();

			connection.ConnectionString = Functions.GetConnectionString();

			connection.ExecuteQuery("CMS.Permission.Delete", pars);

			// Reload the page with new items
			Response.Redirect(Page.Request.Url.ToString());

		}

		/// <summary>
		/// Display the permissions names
		/// </summary>
		private void DisplayPermissionNames()
		{
			GeneralConnection connection = new GeneralConnection();
			connection.ConnectionString = Functions.GetConnectionString();
			QueryDataGrid1.GeneralConnection = connection;

			// A non-empty classid selects the class filter; otherwise the resourceid filter is
			// used, and if that is also missing the condition becomes " resourceid = ''".
			// Strings.Replace with count -1 doubles every single quote, so classid=a'b gives "
			// classid = 'a''b'".
			if (Convert.ToString("") + Request.QueryString["classid"] + "" != "")
			{
				QueryDataGrid1.QueryName = "CMS.Permission.selectpermissionnamesof";
				QueryDataGrid1.WhereCondition = " classid = '" + Strings.Replace(Convert.ToString("") + Request.QueryString["classid"] + "", "'", "''", 1, -1, CompareMethod.Binary) + "'";
			}
			else
			{
				QueryDataGrid1.QueryName = "CMS.Permission.selectpermissionnamesof";
				QueryDataGrid1.WhereCondition = " resourceid = '" + Strings.Replace(Convert.ToString("") + Request.QueryString["resourceid"] + "", "'", "''", 1, -1, CompareMethod.Binary) + "'";
			}
		}
		
		/// <summary>
		/// Grid data bounded - adds confirmation to the delete command
		/// </summary>
		private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			ImageButton delBtn = null;
			
			// Only Item and AlternatingItem rows are wired; header, footer and other row types are
			// skipped.
			if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
			{
				delBtn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
				// The handler returns the result of ConfirmDelete(), so a false result stops the
				// button's postback and nothing is deleted.
				delBtn.Attributes.Add("OnClick", "return ConfirmDelete();");
				delBtn.Attributes.Add("title", deleteHint);
			}
		}

	#endregion
	}
}
