/*
 * Creates or edits one state and ties it to a country. The state id comes from the "id" query
 * string on every request. The country id comes from "countryID" on the first request only and is
 * then kept in view state through CountryID. After the form loads its data, a handler writes that
 * country id into the row, and the back button returns to the country editor with the same id.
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
	using Kentico.CMS.DataEngine;


	/// <summary>
	///		Summary description for EditState.
	/// </summary>
	public class EditState : System.Web.UI.Page
	{
		protected Label lblHeader;
		protected Label lblInfo;
		protected DataForm DataForm1;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Button btnBack;
		private object designerPlaceholderDeclaration;

		/// <summary>
		/// State Id
		/// </summary>
		protected int StateID = 0;

		/// <summary>
		/// Country ID
		/// </summary>
		protected int mCountryID = 0;

		#region "Init"

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);

			this.DataForm1.OnAfterDataLoad +=new DataForm.OnAfterDataLoadEventHandler(this.DataForm1_DataBinding);
			this.DataForm1.OnAfterSave += new DataForm.OnAfterSaveEventHandler(this.DataForm1_OnAfterSave);
			this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
     
		#endregion

		/// <summary>
		/// Gets or sets the country ID
		/// </summary>
		public int CountryID
		{
			get
			{
				// Seeds 0 when view state has no value, so a missing country reads as 0 instead of
				// failing the conversion.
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
			if ("" + Request.QueryString["id"] + "" != "")
			{
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Modify");
					return;
				}

                // int.Parse throws on a non-numeric id.
                StateID = int.Parse("" + Request.QueryString["id"]);
			}
			else
			{
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Create"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Create");
					return;
				}

                StateID = 0;
			}

			lblInfo.Text = "";
			lblInfo.Visible = false;
            lblHeader.Text = ResMan.GetString("EditState.Header");
            btnBack.Text = ResMan.GetString("EditState.BackToCountry");
			if (!this.Page.IsPostBack)
			{
				// Get country id
				if ("" + Request.QueryString["countryID"] + "" != "")
				{
					CountryID = int.Parse("" + Request.QueryString["countryID"]);
				}
				else
				{
					CountryID = 0;
				}

				DataForm1.FormName = "com.state.default";
				DataForm1.ItemID = StateID;
                // A new state clears the form after saving so another can be entered at once; an
                // existing state keeps its values.
                if (StateID > 0)
				{
					DataForm1.ClearAfterSave = false;
				}
				else
				{
					DataForm1.ClearAfterSave = true;
				}
			}
		}
              
		/// <summary>
		/// After data load event handler
		/// </summary>
		private void DataForm1_DataBinding()
		{     
			// Runs after the form loads its row and overwrites the row's CountryID. A saved state
			// therefore belongs to the country in view state, e.g. country 7 when the page was
			// opened with countryID=7.
			DataForm1.BasicForm.DataRow["CountryID"] = CountryID;
		}
        
        
		/// <summary>
		/// After Save event handler
		/// </summary>
		private void DataForm1_OnAfterSave()
		{
			if (DataForm1.FormMode == FormModeEnum.Insert)
			{
				lblInfo.Text = ResMan.GetString("EditState.ChangesInserted");
			}
			else
			{
				lblInfo.Text = ResMan.GetString("EditState.ChangesSaved");
			}

			lblInfo.Visible = true;
		}

		/// <summary>
		/// Back button handler.
		/// </summary>
		private void btnBack_Click(object sender, System.EventArgs e)
		{
            // Returns to the country editor for the same country; with CountryID 0 the target is
            // "EditCountry.aspx?id=0".
            Response.Redirect("EditCountry.aspx?id=" + CountryID);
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
