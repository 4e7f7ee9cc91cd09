/*
 * Shows a form as a blank entry form for testing. Page_Load checks ReadForm permission, reads the
 * form ID and picks the editor support folder from configuration. When the form record exists, it
 * sets the BizForm control's mode on the first request, along with its form name, and puts the
 * display name into the header.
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
	public class TestBizForm : System.Web.UI.Page
    {
        #region "Variables"

        protected BizForm Bizform1;
        protected System.Web.UI.WebControls.Label lblHeader;

        protected int FormID = 0;

        #endregion


        #region "Page events"
		
		private void Page_Load(object sender, System.EventArgs e)
		{
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadForm"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadForm");
                return;
            }

            // Load form ID
            if ("" + Request.QueryString["id"] + "" != "")
            {
                // A missing or empty id leaves FormID at 0, and then the control gets no form
                // name.
                FormID = int.Parse("" + Request.QueryString["id"]);
            }                 

            // Support FCKEditor or FreeTextBox
            if (ConfigurationSettings.AppSettings["CMSWysiwygEditor"] != null && ConfigurationSettings.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor")
            {
                // CMSWysiwygEditor is trimmed and compared in lowercase, so " FCKeditor " selects
                // the FCKEditor folder. A missing or other value selects FreeTextBox.
                Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FCKEditor/";
            }
            else
            {
                Bizform1.FreeTextBoxSupportFolder = "../../aspnet_client/FreeTextBox/";
            }

            if (FormID > 0)
            {
                GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
                DataClass dci = new DataClass("CMS.BizForm", FormID, conn);

                if (!dci.IsEmpty())
                {
                    // Display only on first request
                    if (!this.IsPostBack)
                    {
                        // The mode is set only on the first request; on a postback the control
                        // keeps whatever mode it already holds.
                        Bizform1.FormMode = FormModeEnum.Insert;
                    }
                    Bizform1.FormName = Convert.ToString(dci.GetValue("FormName"));
                    string formHeader = Convert.ToString(dci.GetValue("FormDisplayName"));
                    // The localized header is a format string whose {0} takes the form's display
                    // name.
                    lblHeader.Text = String.Format(ResMan.GetString("TestBizForm.Header"), formHeader);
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
