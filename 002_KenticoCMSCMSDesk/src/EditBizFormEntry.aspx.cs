/*
 * Shows the BizForm control in update mode for one stored entry of a form. After the EditData
 * permission check, Page_Load reads formid and id from the query string and picks the editor
 * support folder from the CMSWysiwygEditor app setting. When both IDs are positive and the form
 * record exists, it sets the control's form name and item ID and the page header.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.ComponentModel;
	using System.Configuration;
	using System.Data;
	using System.Data.OleDb;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;

	using Kentico.CMS.Form;
	using Kentico.CMS.DataEngine;

	public class EditBizFormEntry : System.Web.UI.Page
	{
		protected Kentico.CMS.Form.BizForm Bizform1;
		private System.Object designerPlaceholderDeclaration;
		protected int FormID;
		protected int ItemID;
		protected System.Web.UI.WebControls.Label lblHeader;
		
		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditData"))
			{
				Functions.RedirectToAccessDenied("BizForms.BizForms", "EditData");
				return;
			}


			// Missing parameters leave the IDs at 0, which skips the control setup below;
			// non-numeric values make int.Parse throw.
			if (Request.QueryString["formid"] + "" != "")
			{
				this.FormID = int.Parse(Convert.ToString(Request.QueryString["formid"]));
			}
			if (Request.QueryString["id"] + "" != "") 
			{
				this.ItemID = int.Parse(Convert.ToString(Request.QueryString["id"]));
			}

			// Set the WYSIWYG editor properties
			if((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] != null) &&
				(ConfigurationSettings.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor"))
			{
				Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FCKEditor/";
			}
			else
			{
				Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FreeTextBox/";
			}

			if (FormID > 0 & ItemID > 0)
			{
				GeneralConnection generalConnection = new GeneralConnection(Functions.GetConnectionString());			
				DataClass form = new DataClass("CMS.BizForm", FormID, generalConnection);

				if (!form.IsEmpty())
				{
					Bizform1.FormMode = FormModeEnum.Update;
					Bizform1.FormName = Convert.ToString(form.GetValue("FormName"));
					Bizform1.ItemID = ItemID;

					lblHeader.Text = String.Format(ResMan.GetString("EditBizFormEntry.Header"), Bizform1.FormName);
				}
			}
		}
	}
}
