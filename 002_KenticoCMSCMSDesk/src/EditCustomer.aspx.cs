/*
 * Edits an existing customer or creates a new one through a data form named com.customer.default.
 * An id in the query string means edit and needs Modify permission. No id means create, which
 * needs Create permission and uses ID 0. After each save a localized message says whether the
 * record was inserted or updated.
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

namespace Kentico.CMS.CMSDesk
{
	public class EditCustomer : Page
	{
		#region "Controls"
		protected Label lblHeader;
		protected Label lblInfo;
		protected DataForm DataForm1;
		protected Literal ltlScript;
		#endregion

		#region "Variables"
		protected int CustomerID;
		#endregion

		#region "Event handling"
		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			// Set customer ID
			if (string.Concat("", Request.QueryString["id"], "") != "")
			{
				// Check if the user is authorized to perform this operation
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Modify");
					return;
				}
				CustomerID = int.Parse(string.Concat("", Request.QueryString["id"]));
			}
			else
			{
				// Check if the user is authorized to perform this operation
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Create"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Create");
					return;
				}
				CustomerID = 0;
			}

			// Initialization
			this.lblInfo.Text = "";
			this.lblInfo.Visible = false;

			// Set header title
			this.lblHeader.Text = ResMan.GetString("EditCustomer.Header");

			// Form init
			if (!Page.IsPostBack)
			{
				this.DataForm1.FormName = "com.customer.default";
				this.DataForm1.ItemID = CustomerID;

				if (CustomerID > 0)
				{
					this.DataForm1.ClearAfterSave = false;
				}
				else
				{
					this.DataForm1.ClearAfterSave = true;
				}
			}
		}

		private void DataForm1_OnAfterSave()
		{
			// Show confirmation message
			if (this.DataForm1.FormMode == FormModeEnum.Insert)
			{
				this.lblInfo.Text = ResMan.GetString("EditCustomer.ChangesInserted");
			}
			else
			{
				this.lblInfo.Text = ResMan.GetString("EditCustomer.ChangesSaved");
			}
			this.lblInfo.Visible = true;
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
			this.DataForm1.OnAfterSave += new DataForm.OnAfterSaveEventHandler(this.DataForm1_OnAfterSave);
		}
		#endregion
	}
}
