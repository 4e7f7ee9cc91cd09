using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;


namespace Kentico.CMS.CMSDesk {
    /// <summary>
    /// Summary description for fck_InsertBizForms.
    /// </summary>
    public partial class fck_InsertBizForms : System.Web.UI.Page {

        #region " Base methods"


        /// <summary>
        /// OnInit base function.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e) {

            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }


        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }


        /// <summary>
        /// Init event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Init(object sender, System.EventArgs e) {

            InitializeComponent();
        }


        /// <summary>
        /// Page load event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Load(object sender, System.EventArgs e) {

            if (!this.Page.IsPostBack) {

                // Set up query and datasource
                this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("BizFormList.FormName");

                GeneralConnection conn = new GeneralConnection();
                conn.ConnectionString = Functions.GetConnectionString();
                this.QueryDataGrid1.GeneralConnection = conn;
                this.QueryDataGrid1.QueryName = "CMS.BizForm.SelectList";
            }
        }

        #endregion

    }
}
