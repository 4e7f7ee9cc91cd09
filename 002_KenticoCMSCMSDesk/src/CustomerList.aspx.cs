/*
 * Lists customers in a query-driven grid and lets users with E-Commerce permissions delete them.
 * Load checks the Read permission, localizes the headers and hints, and writes the confirmation
 * text into a hidden input for client script. Each data row's delete button gets a client
 * confirmation. A customer who has orders is not deleted, and an alert is shown instead. After a
 * deletion the page reloads its own URL.
 */
using System;
using Kentico.CMS;
using System.Data;
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.Form;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
	public class CustomerList : Page
	{
		#region "Controls"
		protected Label lblHeader;
		protected QueryDataGrid QueryDataGrid1;
		protected Literal ltlConfirmScript;
		protected Literal ltlScript;
		#endregion

		#region "Variables"
		protected string viewOrdersHint;
		protected string editHint;
		protected string deleteHint;
		#endregion

		#region "Event handling"
		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		/// <summary>
		/// Access is checked first, and the method returns right after the redirect so nothing else
		/// is set up for a user without access.
		/// </summary>
		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			// Check if the user is authorized to perform this operation
			if (!Functions.IsAuthorizedPerResource("E-Commerce", "Read"))
			{
				Functions.RedirectToAccessDenied("E-Commerce", "Read");
				return;
			}

			// Get string constants from resource file
			this.viewOrdersHint = ResMan.GetString("CustomerList.ViewOrdersHint");
			this.editHint = ResMan.GetString("CustomerList.EditHint");
			this.deleteHint = ResMan.GetString("CustomerList.DeleteHint"); 
		 
			// Initialization
			this.ltlScript.Text = "";
			this.lblHeader.Text = ResMan.GetString("CustomerList.Header");

			// Set header text
			((this.QueryDataGrid1.Columns[0] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.Action");
			((this.QueryDataGrid1.Columns[1] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.Customer");
			((this.QueryDataGrid1.Columns[2] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.Company");
			((this.QueryDataGrid1.Columns[3] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.Country");
			((this.QueryDataGrid1.Columns[4] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.State");
			((this.QueryDataGrid1.Columns[5] as System.Web.UI.WebControls.DataGridColumn)).HeaderText = ResMan.GetString("CustomerList.Email");

			// Delete script
			this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("CustomerList.ConfirmDelete") + "\">";
		}

		/// <summary>
		/// Rows binding handler
		/// </summary>
		private void QueryDataGrid1_ItemDataBound(System.Object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
		{
			ImageButton imgBtn = null;

			// Set JavaScript to the command button(s)
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
			{
				imgBtn = (System.Web.UI.WebControls.ImageButton)((TableRow)e.Item).Cells[0].FindControl("btnDelete");
				imgBtn.Attributes.Add("OnClick", "return ConfirmDelete();");
				imgBtn.Attributes.Add("title", this.deleteHint);
			}
		}
		#endregion

		#region "Action methods"
		/// <summary>
		/// The command argument must hold a numeric customer ID, otherwise int.Parse throws. The
		/// same one-row parameter array is used for the order lookup and for the delete.
		/// </summary>
		public void DeleteItem(System.Object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
			// Check if the user is authorized to perform this operation
			if (!Functions.IsAuthorizedPerResource("E-Commerce", "Delete"))
			{
				Functions.RedirectToAccessDenied("E-Commerce", "Delete");
				return;
			}

			// Get customer id
			int customerId = int.Parse(Convert.ToString(e.CommandArgument));

			// Initialize general connection
			GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
			object[,] parameters = new object[1, 3];

			// Check if the customer has orders
			parameters[0, 0] = "@ID";
			parameters[0, 1] = customerId;
			DataSet orders = gc.ExecuteQuery("com.order.selectbycustomer", parameters);

			// Display alert if the page has one or more orders
			if (orders != null && orders.Tables[0].Rows.Count > 0)
			{
				this.ltlScript.Text = "<script language=\"javascript\">";
				// Apostrophes in the localized message are escaped so they do not end the
				// JavaScript string literal early.
				this.ltlScript.Text += " alert('" + ResMan.GetString("CustomerList.CannotDeleteCustomerWithOrders").Replace("'", "\\'") + "'); ";
				this.ltlScript.Text += "</script>";
				return;
			}

			// Delete the customer
			gc.ExecuteQuery("com.customer.delete", parameters);

			// Load the new page for update
			Response.Redirect(this.Page.Request.Url.ToString());
		}
		#endregion

		#region "Web Form Designer generated code"
		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.QueryDataGrid1_ItemDataBound);
		}
		#endregion
	}
}
