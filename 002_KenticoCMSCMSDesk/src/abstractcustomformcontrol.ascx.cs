using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.CMSControls;


namespace Kentico.CMS.CMSDesk {
    public partial class AbstractCustomFormControl : System.Web.UI.UserControl {

        #region base methods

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
        #endregion

        #region page events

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
        }

        #endregion


        #region interface implementation

        public object Value { get { return null; } set { } }
        public bool IsValid() { return false; }
        #endregion
    }
}
