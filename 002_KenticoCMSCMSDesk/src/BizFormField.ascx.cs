/*
 * Puts one checkbox and its label into a control that the field selection page creates once per
 * form field, so the page can read back whether each field was ticked. Checked reads and writes
 * the checkbox state, and FieldName reads and writes the label text; neither property stores
 * anything of its own.
 */
namespace Kentico.CMS.CMSDesk
{
    using System;
    using System.Web;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;

    public class BizFormField : System.Web.UI.UserControl
    {

        #region "Variables"

        // Declaration of UI
        protected System.Web.UI.WebControls.CheckBox chkField;
        protected System.Web.UI.WebControls.Label lblField;

        #endregion

        #region "Properties"

        // Get / Set the checked property
        public bool Checked
        {
            get
            {
                return this.chkField.Checked;
            }
            set
            {
                this.chkField.Checked = value;
            }
        }

        // Get / Set the name of the field
        public string FieldName
        {
            get
            {
                // FieldName only sets what the user sees; the control keeps no column name, so
                // callers must track which column each instance stands for.
                return this.lblField.Text;
            }
            set
            {
                this.lblField.Text = value;
            }
        }

        #endregion
        #region "Methods"

        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN : This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        #region "Web Form Designer generated code"
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        #endregion

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        #endregion
    }
}
