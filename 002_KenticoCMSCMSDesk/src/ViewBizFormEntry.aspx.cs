/*
 * Shows one stored form entry read-only. Page_Load checks ReadData permission and reads the form
 * ID and entry ID from the query string. It picks the editor support folder from configuration.
 * When both IDs are positive and the form record exists, it puts the BizForm control in update
 * mode on that entry, disables it and fills the header with the form's display name.
 */
using System;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

using System.Configuration;

using Kentico.CMS.DataEngine;
using Kentico.CMS.Form;

namespace Kentico.CMS.CMSDesk
{
	public class ViewBizFormEntry : System.Web.UI.Page
	{

        #region "Variables"

        protected BizForm Bizform1;
        protected System.Web.UI.WebControls.Label lblHeader;

        protected int FormID = 0;
        protected int ItemID = 0;

        #endregion

		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
		    // Check user Read BizForm entry
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadData"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadData");
                return;
            }

            // Load form ID
            if ("" + Request.QueryString["formid"] + "" != "")
            {
                // "formid" selects the form and "id" selects the entry within it; a missing or
                // empty value leaves 0.
                FormID = int.Parse("" + Request.QueryString["formid"]);
            }

            // Load item ID
            if ("" + Request.QueryString["id"] + "" != "")
            {
                ItemID = int.Parse("" + Request.QueryString["id"]);
            }

            // Support FCKEditor or FreeTextBox
            if (ConfigurationSettings.AppSettings["CMSWysiwygEditor"] != null && ConfigurationSettings.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor")
            {
                // CMSWysiwygEditor is trimmed and compared in lowercase; a missing or other value
                // selects FreeTextBox.
                Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FCKEditor/";
            }
            else
            {
                Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FreeTextBox/";
            }
            
            // Both IDs must be positive; otherwise the control is left unconfigured.
            if (FormID > 0 && ItemID > 0)
            {
                GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
                // Get info object
                DataClass dci = new DataClass("CMS.BizForm", FormID, conn);
                                
                if (!dci.IsEmpty())
                {
                    // Disable bizform to prevent modifications
                    Bizform1.Enabled = false;
                    
                    // Update mode together with ItemID makes the control show the existing entry's
                    // values.
                    Bizform1.FormMode = FormModeEnum.Update;
                    Bizform1.FormName = Convert.ToString(dci.GetValue("FormName"));
                    Bizform1.ItemID = ItemID;
                                        
                    string formHeader = Convert.ToString(dci.GetValue("FormDisplayName"));
                    // The localized header is a format string whose {0} takes the form's display
                    // name.
                    lblHeader.Text = String.Format(ResMan.GetString("ViewBizFormEntry.Header"), formHeader);
                }
            }
		}

        #endregion

		#region "Web Form Designer generated code"

		protected override void OnInit(System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        #endregion

    }
}
