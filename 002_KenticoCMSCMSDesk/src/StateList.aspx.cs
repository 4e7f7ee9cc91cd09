/*
 * Lists all states with their countries in a grid and offers add and delete actions. Page_Load
 * requires the Read permission and sets the localized texts. The item-bound handler attaches a
 * delete confirmation and a hint to each row's button. DeleteItem requires the Delete permission,
 * removes a state only when no address refers to it, and then reloads the page.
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
	///		Summary description for StateList.
	/// </summary>
	public class StateList : System.Web.UI.Page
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

			btnNew.Text = ResMan.GetString("StateList.New");
            editHint = ResMan.GetString("StateList.EditHint");
            deleteHint = ResMan.GetString("StateList.DeleteHint");
			ltlScript.Text = "";
			
			lblHeader.Text = ResMan.GetString("StateList.Header");
			
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("StateList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("StateList.Name");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("StateList.Country");
 
			// Puts the localized confirmation text into the page in a hidden field with id
			// confirmationText.
			this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("StateList.ConfirmDelete") + "\">";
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
			}
        }

		private void btnNew_Click(object sender, System.EventArgs e)
		{
            // Opens the editor without id or countryID, so the new state starts with country id 0.
            Response.Redirect("EditState.aspx");
		}


		public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
			// Check permission
			if (!Functions.IsAuthorizedPerResource("E-Commerce","Delete"))
			{
				Functions.RedirectToAccessDenied("E-Commerce","Delete");
				return;
			}
            
			// The row's command argument carries the state id and must parse as an integer.
			int stateId = int.Parse(Convert.ToString(e.CommandArgument));
			GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

			DataSet ds = null;
            object[,] parameters = new object[1,3];
			parameters[0,0] = "@ID";
			parameters[0,1] = stateId;

			// Looks for addresses that use this state; any returned row blocks the delete.
			ds = cn.ExecuteQuery("com.address.selectbystate", parameters);
        
			if ((ds != null)&&(ds.Tables[0].Rows.Count > 0))
			{
				this.ltlScript.Text = "<script language=\"javascript\">";
				// Single quotes are escaped so the message stays inside the JavaScript string.
				this.ltlScript.Text += " alert('" +ResMan.GetString("StateList.CannotDeleteAssociatedRecord").Replace("'","\\'")+ "'); ";
				this.ltlScript.Text += "</script>";
			}
			else 
			{
                // A null lookup result also ends up here and deletes the state.
                cn.ExecuteQuery("com.state.delete", parameters);
				// Redirecting to the same URL starts a fresh request, so the grid is rebuilt
				// without the deleted state.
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
