/*
 * Edits one country record through a DataForm and, once the country exists, lists its states in a
 * grid with add and delete actions. The country id comes from the "id" query string on the first
 * request and is then kept in view state through CountryID, so later postbacks and the after-save
 * handler share it. A new country starts at id 0. After its first insert, the handler stores the
 * generated id, which switches the form to update mode and shows the state list on the following
 * requests.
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
	using Kentico.CMS.Form;
	using Kentico.Configuration;

	using Kentico.CMS.DataEngine;


	/// <summary>
	///		Summary description for EditCountry.
	/// </summary>
	public class EditCountry : System.Web.UI.Page
	{
		protected Label lblHeader;
		protected Label lblInfo;
		protected DataForm DataForm1;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Button btnNew;
		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		protected System.Web.UI.WebControls.ImageButton btnDelete;
		protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
		protected System.Web.UI.WebControls.PlaceHolder plcStates;
		private object designerPlaceholderDeclaration;
        protected string editHint = null;
        protected string deleteHint = null;
        protected int mCountryID = 0;

		#region "Init"

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);

			this.DataForm1.OnAfterSave += new DataForm.OnAfterSaveEventHandler(this.DataForm1_OnAfterSave);

            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_ItemDataBound);
            
			this.btnNew.Click += new System.EventHandler(this.btnNew_Click);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		#endregion

		/// <summary>
		/// Gets or sets the country id
		/// </summary>
		public int CountryID
		{
			get
			{
				// A missing view state entry is seeded with 0, so a new country reads as 0 and the
				// conversion below never sees null.
				if (this.ViewState["CountryID"] == null)
				{
					this.ViewState["CountryID"] = 0;
				}
				return System.Convert.ToInt32(this.ViewState["CountryID"]);
			}
			set
			{
				this.ViewState["CountryID"] = value;
			}
		}


		/// <summary>
		/// Page load.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!this.IsPostBack)
			{
				// Prefixing with "" turns a missing parameter into an empty string, so only a
				// non-empty id selects edit mode. Permission checks and id parsing run only on the
				// first request; postbacks reuse the id kept in view state.
				if ("" + Request.QueryString["id"] + "" != "")
				{
					if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
					{
						Functions.RedirectToAccessDenied("E-Commerce", "Modify");
						return;
					}

					// int.Parse throws on a non-numeric id such as "abc".
					CountryID = int.Parse("" + Request.QueryString["id"]);
				}
				else
				{
					if (!Functions.IsAuthorizedPerResource("E-Commerce", "Create"))
					{
						Functions.RedirectToAccessDenied("E-Commerce", "Create");
						return;
					}

					CountryID = 0;
				}
			}

			// States can only be attached to a saved country, so the state section stays hidden
			// while the id is 0.
			plcStates.Visible = CountryID != 0;
			lblInfo.Text = "";
			lblInfo.Visible = false;

            lblHeader.Text = ResMan.GetString("EditCountry.Header");

			if (!this.Page.IsPostBack)
			{
				DataForm1.FormName = "com.country.default";
				DataForm1.ClearAfterSave = false;
			}
			else
			{
				// On postback a non-zero id means the country already exists, so saving updates
				// instead of inserting. For example, after country 7 is inserted, the next
				// postback edits row 7.
				if (CountryID != 0)
				{
					DataForm1.FormMode = FormModeEnum.Update;
				}
			}

			DataForm1.ItemID = CountryID;
			btnNew.Text = ResMan.GetString("StateList.New");
            editHint = ResMan.GetString("StateList.EditHint");
            deleteHint = ResMan.GetString("StateList.DeleteHint");
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("StateList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("StateList.Name");
 
			// Limits the state grid to this country's rows. The id is an int, so the condition is
			// built from a number, e.g. "C.CountryID = 7".
			QueryDataGrid1.WhereCondition = "C.CountryID = " + CountryID;
                        

            // Puts the localized delete confirmation text into the page in a hidden field with id
            // confirmationText.
            this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("StateList.ConfirmDelete") + "\">";
		}


		/// <summary>
		/// After Save event handler
		/// </summary>
		private void DataForm1_OnAfterSave()
		{
			if (DataForm1.FormMode == FormModeEnum.Insert)
			{
				// Reads the id produced by the insert from the saved row and stores it in view
				// state, so later postbacks take the update branch in Page_Load.
				CountryID = System.Convert.ToInt32(DataForm1.BasicForm.DataRow["CountryID"]);
				DataForm1.BasicForm.LoadData(DataForm1.BasicForm.DataRow);
                lblInfo.Text = ResMan.GetString("EditCountry.ChangesInserted");
				// Points the form at the new record so it keeps editing the same country.
				DataForm1.ItemID = CountryID;
			}
			else
			{
                lblInfo.Text = ResMan.GetString("EditCountry.ChangesSaved");
			}

			plcStates.Visible = CountryID != 0;
			lblInfo.Visible = true;
		}



        private void QueryDataGrid1_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {           
			ImageButton btnDelete = null;
			// Only data rows carry the delete button; header, footer and pager rows are skipped.
			if ((e.Item.ItemType == ListItemType.AlternatingItem) | (e.Item.ItemType == ListItemType.Item))
			{
				btnDelete = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
				// The click runs ConfirmDelete on the client, and a false result cancels the
				// postback.
				btnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
                btnDelete.Attributes.Add("title", deleteHint);
			}
        }

		/// <summary>
		/// New state button handler.
		/// </summary>
		private void btnNew_Click(object sender, System.EventArgs e)
		{
			// Passes this country's id so the state editor assigns the new state to it.
			Response.Redirect("EditState.aspx?countryID=" + CountryID);
		}


		/// <summary>
		/// Delete Item Event Handler.
		/// </summary>
		public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("E-Commerce", "Delete"))
			{
				Functions.RedirectToAccessDenied("E-Commerce", "Delete");
				return;
			}

			// The grid command argument carries the state id and must parse as an integer.
			int stateId = int.Parse(Convert.ToString(e.CommandArgument));
			GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

			DataSet ds = null;
			object[,] parameters = new object[1, 3];
			parameters[0, 0] = "@ID";
			parameters[0, 1] = stateId;

			// Looks for addresses that use this state; any returned row blocks the delete.
			ds = cn.ExecuteQuery("com.address.selectbystate", parameters);

			if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
			{
				ltlScript.Text = "<script language=\"javascript\">";
                // Single quotes are escaped, e.g. "can't" becomes "can\'t", so the message stays
                // inside the JavaScript string.
                ltlScript.Text += " alert('" + ResMan.GetString("StateList.CannotDeleteAssociatedRecord").Replace("'", "\\'") + "'); ";
				ltlScript.Text += "</script>";
			}
			else
			{
				// Reuses the same @ID parameter. A null result from the lookup also reaches this
				// branch.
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
