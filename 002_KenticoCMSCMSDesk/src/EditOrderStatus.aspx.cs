/*
 * Creates or edits one order status through a DataForm named "com.orderstatus.default". The "id"
 * query string selects the record and is read again on every request. An existing record requires
 * the Modify permission and a new one requires Create. The after-save handler only reports whether
 * an insert or an update took place.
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
	///		Summary description for EditOrderStatus.
	/// </summary>
	public class EditOrderStatus : System.Web.UI.Page
	{
		protected Label lblHeader;
		protected Label lblInfo;
        protected DataForm DataForm1;
        protected System.Web.UI.WebControls.Literal ltlScript;
		private object designerPlaceholderDeclaration;

        /// <summary>
        /// OrderStatus ID
        /// </summary>
        protected int  OrderStatusID = 0;
        
		#region "Init"

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
			this.DataForm1.OnAfterSave += new DataForm.OnAfterSaveEventHandler(this.DataForm1_OnAfterSave);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
     
		#endregion


		/// <summary>
		/// Page load.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// An empty or missing id means a new order status with id 0.
			if ("" + Request.QueryString["id"] + "" != "")
			{
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Modify");
					return;
				}

                // int.Parse throws on a non-numeric id.
                OrderStatusID = int.Parse("" + Request.QueryString["id"]);
			}
			else
			{
				if (!Functions.IsAuthorizedPerResource("E-Commerce", "Create"))
				{
					Functions.RedirectToAccessDenied("E-Commerce", "Create");
					return;
				}

                OrderStatusID = 0;
			}

			lblInfo.Text = "";
			lblInfo.Visible = false;
            lblHeader.Text = ResMan.GetString("EditOrderStatus.Header");
			// Form setup runs only on the first request; on postbacks the form keeps its own
			// state.
			if (!this.Page.IsPostBack)
			{
				DataForm1.FormName = "com.orderstatus.default";
                DataForm1.ItemID = OrderStatusID;
                // A new record clears the form after saving so another status can be entered,
                // while an existing one keeps its saved values on screen.
                if (OrderStatusID > 0)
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
		/// After Save event handler
		/// </summary>
		private void DataForm1_OnAfterSave()
		{
			if (DataForm1.FormMode == FormModeEnum.Insert)
			{
				lblInfo.Text = ResMan.GetString("EditOrderStatus.ChangesInserted");
			}
			else
			{
				lblInfo.Text = ResMan.GetString("EditOrderStatus.ChangesSaved");
			}

			lblInfo.Visible = true;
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
