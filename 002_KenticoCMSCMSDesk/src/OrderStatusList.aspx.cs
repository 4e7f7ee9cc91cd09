/*
 * Lists order statuses in a grid with localized headers, shows their closed and new flags as Yes
 * or No, and offers add and delete actions. Page_Load requires the Read permission and fills the
 * labels, headers and hidden confirmation text. The item-bound handler fixes up each data row.
 * DeleteItem requires the Delete permission, removes a status only when no order refers to it, and
 * then reloads the page.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Text;
	using System.Resources;

	using Kentico.CMS.DataEngine;
	using Kentico.CMS.Form;
    
	/// <summary>
	///		Summary description for OrderStatusList.
	/// </summary>
	public class OrderStatusList : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Button btnNew;
		protected Label lblHeader;
		protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		protected System.Web.UI.WebControls.Literal ltlScript;
		private object designerPlaceholderDeclaration;
        protected string editHint = null;
        protected string deleteHint = null;

		#region "Init"
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);

            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_ItemDataBound);
            
			this.btnNew.Click += new System.EventHandler(this.btnNew_Click);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("E-Commerce" , "Read"))
			{
				Functions.RedirectToAccessDenied("E-Commerce" , "Read");
				return;
			}

			btnNew.Text = ResMan.GetString("OrderStatusList.New");
            editHint = ResMan.GetString("OrderStatusList.EditHint");
            deleteHint = ResMan.GetString("OrderStatusList.DeleteHint");
			ltlScript.Text = "";

			lblHeader.Text = ResMan.GetString("OrderStatusList.Header");

			// These column indexes must match the ones used in QueryDataGrid1_ItemDataBound: 3 for
			// the closed flag and 4 for the new flag.
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("OrderStatusList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("OrderStatusList.DisplayName");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("OrderStatusList.CodeName");
			QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("OrderStatusList.IsClosed");
            QueryDataGrid1.Columns[4].HeaderText = ResMan.GetString("OrderStatusList.IsNew");

			// Puts the localized confirmation text into the page in a hidden field with id
			// confirmationText.
			this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("OrderStatusList.ConfirmDelete") + "\">";
		}


        private void QueryDataGrid1_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {           
			ImageButton btnDelete = null;
			// Only data rows hold the delete button; header, footer and pager rows are skipped.
			if ((e.Item.ItemType == ListItemType.AlternatingItem) | (e.Item.ItemType == ListItemType.Item))
			{
				btnDelete = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                
				// The click runs ConfirmDelete on the client, and a false result cancels the
				// postback.
				btnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
                btnDelete.Attributes.Add("title", deleteHint);

				// Convert.ToBoolean turns the row's flag into the displayed text. A DBNull value
				// in the column makes it throw.
				if (System.Convert.ToBoolean(((System.Data.DataRowView)e.Item.DataItem).Row["StatusOrderIsClosed"]))
				{       
                    e.Item.Cells[3].Text = ResMan.GetString("OrderStatusList.Yes");
				}
                else
                {
                    e.Item.Cells[3].Text = ResMan.GetString("OrderStatusList.No");
                }

                if (System.Convert.ToBoolean(((System.Data.DataRowView)e.Item.DataItem).Row["StatusOrderIsNew"]))
                {
                    e.Item.Cells[4].Text = ResMan.GetString("OrderStatusList.Yes");
                }
                else
                {
                    e.Item.Cells[4].Text = ResMan.GetString("OrderStatusList.No");
                }
			}
        }

		private void btnNew_Click(object sender, System.EventArgs e)
		{
            // Opens the editor without an id, so it starts a new order status.
            Response.Redirect("EditOrderStatus.aspx");
		}


		public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
			// Check permission
			if (!Functions.IsAuthorizedPerResource("E-Commerce","Delete"))
			{
				Functions.RedirectToAccessDenied("E-Commerce","Delete");
				return;
			}
            
			// stateId holds the order status id taken from the row's command argument, which must
			// parse as an integer.
			int stateId = int.Parse(Convert.ToString(e.CommandArgument));
			GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

			DataSet ds = null;
            object[,] parameters = new object[1,3];
			parameters[0,0] = "@ID";
			parameters[0,1] = stateId;

			// Looks for orders that use this status; any returned row blocks the delete.
			ds = cn.ExecuteQuery("com.order.selectbyorderstatus", parameters);
        
			if ((ds != null)&&(ds.Tables[0].Rows.Count > 0))
			{
				this.ltlScript.Text = "<script language=\"javascript\">";
				// Single quotes are escaped, e.g. "can't" becomes "can\'t", so the message stays
				// inside the JavaScript string.
				this.ltlScript.Text += " alert('" +ResMan.GetString("OrderStatusList.CannotDeleteAssociatedRecord").Replace("'","\\'")+ "'); ";                                
				this.ltlScript.Text += "</script>";
			}
			else 
			{
                // A null lookup result also ends up here and deletes the status.
                cn.ExecuteQuery("com.orderstatus.delete", parameters);
				// Redirecting to the same URL starts a fresh request, so the grid is rebuilt
				// without the deleted status.
				Response.Redirect(this.Page.Request.Url.ToString());
			}
		}


		#region "Init"

		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		#endregion
	}
}
