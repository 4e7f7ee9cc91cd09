/*
 * Collects one postal address through text boxes and a country and state pair of drop-down lists,
 * and turns it into an Address object or fills the fields from one. During Init the country list
 * is filled from the database, and the state list is then filled for whichever country is
 * selected. Each country change posts back and refills the states. IsValid checks the current
 * input against the database, and the Address property reads or writes all fields at once. The
 * setter loads the state list before it selects a state, so the state value can be found among the
 * items.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS;
using Kentico.Commerce;
using Kentico.CMS.DataEngine;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
	public class CMSDeskCommerceAddress : UserControl
	{
		#region "Controls"
		protected Label lblName;
		protected TextBox txtName;
		protected Label lblPhone;
		protected TextBox txtPhone;
		protected Label lblAddress1;
		protected TextBox txtAddress1;
		protected Label lblAddress2;
		protected TextBox txtAddress2;
		protected Label lblCity;
		protected TextBox txtCity;
		protected Label lblZip;
		protected TextBox txtZip;
		protected Label lblCountry;
		protected DropDownList drpCountry;
		protected Label lblState;
		protected DropDownList drpState;
		protected PlaceHolder pnlState;
		#endregion

		#region "Event handling"
		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		/// <summary>
		/// Fills the country list only when it has no items. DataBind leaves the first country
		/// selected, so at least one country row is needed: int.Parse of an empty SelectedValue
		/// would throw.
		/// </summary>
		private void Control_Init(System.Object sender, System.EventArgs e)
		{
			// Load data to combo lists
			if (this.drpCountry.Items.Count == 0)
			{
				GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
				DataSet ds = gc.ExecuteQuery("com.country.selectlist", null, "", "CountryName");

				// Bind country
				this.drpCountry.DataSource = ds.Tables[0];
				this.drpCountry.DataTextField = "CountryName";
				this.drpCountry.DataValueField = "CountryID";
				this.drpCountry.DataBind();

				// Bind state
				LoadSelectedStates(int.Parse(this.drpCountry.SelectedValue));
			}
		}

		/// <summary>
		/// Labels are localized on every load. AutoPostBack makes a country change post back, so
		/// drpCountry_SelectedIndexChanged can reload the states in the same request.
		/// </summary>
		private void Control_Load(System.Object sender, System.EventArgs e)
		{
			// Get strings from resource file
			this.lblName.Text = ResMan.GetString("CommerceAddress.Name");
			this.lblPhone.Text = ResMan.GetString("CommerceAddress.Phone");
			this.lblAddress1.Text = ResMan.GetString("CommerceAddress.Address1");
			this.lblAddress2.Text = ResMan.GetString("CommerceAddress.Address2");
			this.lblCity.Text = ResMan.GetString("CommerceAddress.City");
			this.lblZip.Text = ResMan.GetString("CommerceAddress.Zip");
			this.lblCountry.Text = ResMan.GetString("CommerceAddress.Country");
			this.lblState.Text = ResMan.GetString("CommerceAddress.State");

			// Set events
			this.drpCountry.AutoPostBack = true;
		}

		/// <summary>
		/// Rebinding the state list drops any earlier state selection, so the first state of the
		/// new country becomes the default.
		/// </summary>
		private void drpCountry_SelectedIndexChanged(System.Object sender, System.EventArgs e)
		{
			// Load states for selected country
			LoadSelectedStates(int.Parse(this.drpCountry.SelectedValue));
		}
		#endregion

		#region "Methods"
		/// <summary>
		/// Falls back to the first item when nothing is selected and to null when the list is
		/// empty. For example, a country with no states gives a null AddressStateID.
		/// </summary>
		private static object GetSelectedValue(ListControl control)
		{
			if (control.SelectedItem != null)
			{
				return control.SelectedItem.Value;
			}
			else if (control.Items.Count > 0)
			{
				return control.Items[0].Value;
			}
			return null;
		}

		/// <summary>
		/// Binds the states whose country matches countryID and shows the state row only when at
		/// least one state exists. Only the name and value columns of the one-row parameter array
		/// are filled.
		/// </summary>
		private void LoadSelectedStates(int countryID)
		{
			GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
			DataSet ds = null;
			object[,] parameters = new object[1, 3];

			// Get states for country
			parameters[0, 0] = "@ID";
			parameters[0, 1] = countryID;
			ds = gc.ExecuteQuery("com.state.selectbycountry", parameters);
			this.drpState.DataSource = ds.Tables[0];
			this.drpState.DataTextField = "StateName";
			this.drpState.DataValueField = "StateID";
			this.drpState.DataBind();

			// Hide state select box when there are no states
			if (ds.Tables[0].Rows.Count > 0)
			{
				this.pnlState.Visible = true;
			}
			else
			{
				this.pnlState.Visible = false;
			}
		}
		#endregion

		#region "Public methods"
		/// <summary>
		/// Checks every rule instead of stopping at the first failure, so all messages are
		/// gathered. Each message is appended to errorLabel with a trailing space, and the label is
		/// never cleared here, so the caller decides when old text goes away. Returns false if any
		/// check failed.
		/// </summary>
		public bool IsValid(Label errorLabel)
		{
			bool result = true;

			if (errorLabel == null)
			{
				throw new ArgumentNullException("errorLabel");
			}

			// Name can't be empty
			if (string.Concat(this.txtName.Text.Trim(), "") == "")
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorEmptyName") + " ";
				result = false;
			}

			// Address line 1 can't be empty
			if (string.Concat(this.txtAddress1.Text.Trim(), "") == "")
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorEmptyAddress") + " ";
				result = false;
			}

			// City can't be empty
			if (string.Concat(this.txtCity.Text.Trim(), "") == "")
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorEmptyCity") + " ";
				result = false;
			}

			// Zip can't be empty
			if (string.Concat(this.txtZip.Text.Trim(), "") == "")
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorEmptyZip") + " ";
				result = false;
			}

			// Check country ID
			int parentCountryID = 0;
			if (Information.IsNumeric(this.drpCountry.SelectedValue))
			{
				DataClass dataClass = new DataClass("COM.Country", this.drpCountry.SelectedValue, new GeneralConnection(Functions.GetConnectionString()));

				if (dataClass.IsEmpty())
				{
					errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorInvalidCountry") + " ";
					result = false;
				}
				else
				{
					// Get parent country ID
					parentCountryID = Convert.ToInt32(dataClass.GetValue("CountryID"));
				}
			}
			else
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorInvalidCountry") + " ";
				result = false;
			}

			// Check state ID
			if (Information.IsNumeric(this.drpState.SelectedValue))
			{
				DataClass dataClass = new DataClass("COM.State", this.drpState.SelectedValue, new GeneralConnection(Functions.GetConnectionString()));

				if (dataClass.IsEmpty())
				{
					errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorInvalidState") + " ";
					result = false;
				}
				else if (parentCountryID > 0 && Convert.ToInt32(dataClass.GetValue("CountryID")) != parentCountryID)
				{
					errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorInvalidState") + " ";
					result = false;
				}
			}
			else if (string.Concat(this.drpState.SelectedValue, "") != "")
			{
				errorLabel.Text += ResMan.GetString("CommerceAddress.ErrorInvalidState") + " ";
				result = false;
			}

			return result;
		}

		/// <summary>
		/// The getter stores trimmed text. Country and state are stored as the selected item's
		/// string value, or null for an empty list.
		/// </summary>
		public Address Address
		{
			get
			{
				Address address = new Address();
				address.SetValue("AddressName", this.txtName.Text.Trim());
				address.SetValue("DeliveryPhone", txtPhone.Text.Trim());
				address.SetValue("AddressLine1", this.txtAddress1.Text.Trim());
				address.SetValue("AddressLine2", this.txtAddress2.Text.Trim());
				address.SetValue("AddressCity", this.txtCity.Text.Trim());
				address.SetValue("AddressZip", this.txtZip.Text.Trim());
				address.SetValue("AddressCountryID", GetSelectedValue(this.drpCountry));
				address.SetValue("AddressStateID", GetSelectedValue(this.drpState));

				return address;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException();
				}

				// A missing country converts to 0, so the country that is already selected is used
				// instead. The states are loaded before drpState.SelectedValue is set, so the
				// stored state can be matched against the items.
				int countryID = Convert.ToInt32(value.GetValue("AddressCountryID"));
				if (countryID == 0)
				{
					countryID = Convert.ToInt32(GetSelectedValue(this.drpCountry));
				}
				LoadSelectedStates(countryID);

				this.txtName.Text = Convert.ToString(value.GetValue("AddressName"));
				txtPhone.Text = Convert.ToString(value.GetValue("DeliveryPhone"));
				this.txtAddress1.Text = Convert.ToString(value.GetValue("AddressLine1"));
				this.txtAddress2.Text = Convert.ToString(value.GetValue("AddressLine2"));
				this.txtCity.Text = Convert.ToString(value.GetValue("AddressCity"));
				this.txtZip.Text = Convert.ToString(value.GetValue("AddressZip"));
				this.drpCountry.SelectedValue = Convert.ToString(countryID);
				this.drpState.SelectedValue = Convert.ToString(value.GetValue("AddressStateID"));
			}
		}
		#endregion

		#region "Web Form Designer generated code"
		/// <summary>
		/// The handlers are attached before base.OnInit raises Init, so Control_Init runs during
		/// this same Init.
		/// </summary>
		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Init += new System.EventHandler(this.Control_Init);
			this.Load += new System.EventHandler(this.Control_Load);
			this.drpCountry.SelectedIndexChanged += new System.EventHandler(this.drpCountry_SelectedIndexChanged);
		}
		#endregion
	}
}
