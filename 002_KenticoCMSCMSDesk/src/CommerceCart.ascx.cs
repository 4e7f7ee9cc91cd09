/*
 * Shows a shopping cart kept in session state as a DataSet of order item rows and works out its
 * prices. Init takes the cart from session, or builds an empty one from the order item schema with
 * a computed Subtotal column. Unload writes it back, so the DataSet survives between requests.
 * Clicks such as Recalculate run before PreRender. PreRender therefore formats, totals and binds
 * the rows as they are after those changes. The public properties build shipping, VAT and rounded
 * totals from configuration values and from the Order helpers.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS;
using Kentico.CMS.MetadataEngine;
using Kentico.Configuration;
using Kentico.Commerce;

namespace Kentico.CMS.CMSDesk
{
	public class CMSDeskCommerceCart : UserControl
	{
		#region "Controls"
		protected DataGrid DataGrid1;
		protected Label lblShipping;
		protected Label lblShippingCost;
		protected Label lblVat;
		protected Panel pnlVatContent;
		protected Panel pnlVatSummary;
		protected Label lblRoundedAmount;
		protected Label lblRoundedAmountCost;
		protected Label lblTotal;
		protected Label lblTotalCost;
		protected Button btnRecalculate;
		protected Label lblInfo;
		protected Panel pnlContent;
		#endregion

		#region "Variables"
		/// <summary>
		/// The whole cart for the current request. It is loaded in Control_Init and saved to
		/// session in Control_Unload.
		/// </summary>
		private DataSet mCommerceCart = null;
		#endregion

		#region "Event handling"
		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		private void Control_Init(System.Object sender, System.EventArgs e)
		{
			// Info text is set for the current request only
			this.lblInfo.EnableViewState = false;

			// Get cart content from session
			mCommerceCart = (DataSet)Session["CommerceCart"];

			// Load schema if session is empty
			if (mCommerceCart == null)
			{
				mCommerceCart = new DataSet();
				mCommerceCart.ReadXmlSchema(MetadataProvider.GetXmlSchema("COM.OrderItem"));
				// Add column for subtotal
				mCommerceCart.Tables[0].Columns.Add("Subtotal", typeof(Double), "UnitPrice * Units");
			}
		}

		private void Control_Load(System.Object sender, System.EventArgs e)
		{
			// Set text caption
			this.lblShipping.Text = ResMan.GetString("CommerceCart.ShippingCost");
			this.lblVat.Text = ResMan.GetString("CommerceCart.VATCost");
			this.lblRoundedAmount.Text = ResMan.GetString("CommerceCart.RoundedAmountCost");
			this.lblTotal.Text = ResMan.GetString("CommerceCart.TotalCost");
			this.btnRecalculate.Text = ResMan.GetString("CommerceCart.Recalculate");

			// Set the data grid captions
			this.DataGrid1.Columns[0].HeaderText = ResMan.GetString("CommerceCart.Product");
			this.DataGrid1.Columns[1].HeaderText = ResMan.GetString("CommerceCart.Quantity");
			this.DataGrid1.Columns[2].HeaderText = ResMan.GetString("CommerceCart.UnitPrice");
			this.DataGrid1.Columns[3].HeaderText = ResMan.GetString("CommerceCart.Subtotal");
			this.DataGrid1.Columns[4].HeaderText = ResMan.GetString("CommerceCart.VAT");
			this.DataGrid1.Columns[5].HeaderText = ResMan.GetString("CommerceCart.Remove");

			// Init info label
			this.lblInfo.Visible = false;
		}

		/// <summary>
		/// Replaces {1} in the currency format with the currency code, because the grid's
		/// DataFormatString gets only the value as {0}. For example, "{0:N2} {1}" with currency USD
		/// becomes "{0:N2} USD". The VAT column and VAT panel follow the COMUseVat setting.
		/// </summary>
		private void Control_PreRender(System.Object sender, System.EventArgs e)
		{
			// Prepare cost and vat data format and currency
			string currencyFormat = this.CurrencyFormat.Replace("{1}", Kentico.Configuration.ConfigManager.GetStringValue("COMDefaultCurrency"));
			string percentFormat = this.PercentFormat;
			// Set data format and currency
			((BoundColumn)this.DataGrid1.Columns[2]).DataFormatString = currencyFormat;
			((BoundColumn)this.DataGrid1.Columns[3]).DataFormatString = currencyFormat;
			((BoundColumn)this.DataGrid1.Columns[4]).DataFormatString = percentFormat;

			// Calculate prices and vat
			if (this.IsEmpty)
			{
				this.pnlContent.Visible = false;
				this.lblInfo.Text += ResMan.GetString("CommerceCart.EmptyCart") + " ";
			}
			else
			{
				// Set visibility of VAT column
				if (!Kentico.Configuration.ConfigManager.GetBooleanValue("COMUseVat"))
				{
					this.DataGrid1.Columns[4].Visible = false;
					this.pnlVatContent.Visible = false;
				}
				else
				{
					this.DataGrid1.Columns[4].Visible = true;
					this.pnlVatContent.Visible = true;
				}

				// Update prices
				this.UpdatePrices();
			}

			// Show info text if any
			if (this.lblInfo.Text != "")
			{
				this.lblInfo.Visible = true;
			}

			// Bind datagrid
			this.DataGrid1.DataSource = this.mCommerceCart;
			this.DataGrid1.DataBind();
		}

		private void Control_Unload(System.Object sender, System.EventArgs e)
		{
			// Store data in session
			Session["CommerceCart"] = mCommerceCart;
		}

		/// <summary>
		/// For each grid row, a quantity that parses and is above zero replaces Units, and a parsed
		/// quantity of zero or less removes the row. Text that fails to parse leaves the quantity
		/// unchanged. Rows are found through the grid's data key with Rows.Find, which needs a
		/// primary key on the cart table.
		/// </summary>
		private void btnRecalculate_Click(System.Object sender, System.EventArgs e)
		{
			// Go through the list of the items
			foreach (DataGridItem item in this.DataGrid1.Items)
			{
				// Get controls
				TextBox txtUnits = (TextBox)item.Cells[1].Controls[1];
				CheckBox chbREmove = (CheckBox)item.Cells[5].Controls[1];

				// Parse units to double
				bool ok = false;
				double dblUnits = 0.0;
				try
				{
					dblUnits = double.Parse(txtUnits.Text);
					ok = true;
				}
				catch
				{
					ok = false;
				}
				DataRow row = null;
				row = this.mCommerceCart.Tables[0].Rows.Find(this.DataGrid1.DataKeys[item.ItemIndex]);
				if (row != null)
				{
					// If value is ok then set A recalculate the items
					if (ok)
					{
						if (dblUnits > 0.0)
						{
							row["Units"] = dblUnits;
						}
						else
						{
							this.RemoveItem(row);
						}
					}
					// Remove item
					if (chbREmove.Checked == true && row.RowState != DataRowState.Detached)
					{
						this.RemoveItem(row);
					}
				}
			}

		}
		#endregion

		#region "Auxiliary methods"
		/// <summary>
		/// Total labels use the full format, with {0} as the amount and {1} as the currency. One
		/// literal line per VAT rate is added to the summary panel, and the shipping label gets the
		/// shipping VAT rate appended.
		/// </summary>
		private void UpdatePrices()
		{
			string defaultCurrency = Kentico.Configuration.ConfigManager.GetStringValue("COMDefaultCurrency");
			string currencyFormat = this.CurrencyFormat;
			string percentFormat = this.PercentFormat;

			// Update prices
			this.lblShippingCost.Text = string.Format(currencyFormat, this.ShippingCost, defaultCurrency);
			this.lblRoundedAmountCost.Text = string.Format(currencyFormat, this.RoundDifference, defaultCurrency);
			this.lblTotalCost.Text = string.Format(currencyFormat, this.RoundedTotalCost, defaultCurrency);

			// Update VAT summary
			if (Kentico.Configuration.ConfigManager.GetBooleanValue("COMUseVat"))
			{
				DataSet vatSummary = Order.GetVatSummary(this.OrderItems);
				if (vatSummary != null)
				{
					foreach (DataRow row in vatSummary.Tables[0].Rows)
					{
						LiteralControl c = new LiteralControl();
						c.Text = string.Format(percentFormat, row["VatRate"]);
						c.Text += ": ";
						c.Text += string.Format(currencyFormat, row["VatPrice"], defaultCurrency);
						c.Text += "<br>";
						this.pnlVatSummary.Controls.Add(c);
					}
				}
				// Add shipping VAT rate to shipping cost column
				this.lblShippingCost.Text += " + " + string.Format(percentFormat, Kentico.Configuration.ConfigManager.GetDoubleValue("COMShippingVatRate"));
				this.lblShippingCost.Text += " " + ResMan.GetString("CommerceCart.VAT");
			}
		}

		private void RemoveItem(DataRow item)
		{
			this.mCommerceCart.Tables[0].Rows.Remove(item);
		}
		#endregion

		#region "Public methods"
		/// <summary>
		/// A null item is ignored. ItemArray gives a new array, so changing values here does not
		/// touch the item's own row. Values are placed by position, so the item's columns must
		/// follow the cart schema's order. The computed Subtotal fills itself.
		/// </summary>
		public void AddOrderItem(OrderItem item)
		{
			double defaultVat = Kentico.Configuration.ConfigManager.GetDoubleValue("COMDefaultVatRate");

			if (item != null)
			{
				
				// Set default VAT if value is empty
				if (item.GetValue("VatRate") == null)
				{
					item.SetValue("VatRate", defaultVat);
				}

				// Get row to add values from item
				object[] values = item.DataRow.ItemArray;				
				
				if (values[0] is DBNull)
				{
					values[0] = null;
				}
				values[1] = -1;

				// Add to cart
				mCommerceCart.Tables[0].Rows.Add(values);
			}
		}

		public void ClearOrderItems()
		{
			this.mCommerceCart.Tables[0].Rows.Clear();
		}
		#endregion

		#region "Properties"
		public Label InfoLabel
		{
			get
			{
				return this.lblInfo;
			}
		}
		
		public bool IsEmpty
		{
			get
			{
				return (this.mCommerceCart.Tables[0].Rows.Count == 0);
			}
		}
		
		/// <summary>
		/// A copy without the computed Subtotal column is what the Order price and VAT helpers
		/// receive, and the cart's own table is left untouched.
		/// </summary>
		public DataSet OrderItems
		{
			get
			{
				DataSet orderItems = this.mCommerceCart.Copy();
				orderItems.Tables[0].Columns.Remove("Subtotal");
				return orderItems;
			}
		}
		
		public double OrderItemsCost
		{
			get
			{
				return Kentico.Commerce.Order.CountTotalPrice(this.OrderItems);
			}
		}
		
		public double OrderItemsVat
		{
			get
			{
				if (Kentico.Configuration.ConfigManager.GetBooleanValue("COMUseVat"))
				{
					return Kentico.Commerce.Order.CountTotalVat(this.OrderItems);
				}
				return 0.0;
			}
		}
		
		/// <summary>
		/// Items, item VAT, shipping and shipping VAT added together. The VAT parts are 0 when
		/// COMUseVat is off.
		/// </summary>
		public double OrderTotalCost
		{
			get
			{
				double total = 0.0;
				total += this.OrderItemsCost + this.OrderItemsVat;
				total += this.ShippingCost + this.ShippingVat;
				return total;
			}
		}
		
		public double RoundDifference
		{
			get
			{
				return Kentico.Commerce.Order.GetRoundDifference(this.OrderTotalCost);
			}
		}
		
		public double RoundedTotalCost
		{
			get
			{
				return Kentico.Commerce.Order.GetRoundedPrice(this.OrderTotalCost);
			}
		}
		
		public double ShippingCost
		{
			get
			{
				return Kentico.Configuration.ConfigManager.GetDoubleValue("COMShippingCost");
			}
		}
		
		/// <summary>
		/// COMShippingVatRate is a percentage. For example, shipping 10 at rate 20 gives 10 / 100 *
		/// 20 = 2.
		/// </summary>
		public double ShippingVat
		{
			get
			{
				if (Kentico.Configuration.ConfigManager.GetBooleanValue("COMUseVat"))
				{
					return this.ShippingCost / 100.0 * Kentico.Configuration.ConfigManager.GetDoubleValue("COMShippingVatRate");
				}
				
				
				return 0.0;
			}
		}
		
		private string CurrencyFormat
		{
			get
			{
				return Kentico.Configuration.ConfigManager.GetStringValue("COMCurrencyFormat");
			}
		}
		
		private string PercentFormat
		{
			get
			{
				return Kentico.Configuration.ConfigManager.GetStringValue("COMPercentFormat");
			}
		}
		#endregion

		#region "Web Form Designer generated code"
		/// <summary>
		/// The handlers are wired before base.OnInit raises Init, so Control_Init loads the cart
		/// before Load, PreRender and Unload use it.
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
			this.PreRender += new System.EventHandler(this.Control_PreRender);
			this.Unload += new System.EventHandler(this.Control_Unload);
			this.btnRecalculate.Click += new System.EventHandler(this.btnRecalculate_Click);
		}
		#endregion
	}
}
