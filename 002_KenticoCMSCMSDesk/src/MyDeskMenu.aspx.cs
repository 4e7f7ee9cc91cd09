/*
 * Declares a page with no logic of its own: initialization only wires an empty Load handler, so
 * loading the page runs no custom code.
 */
namespace Kentico.CMS.CMSDesk
{
    #region "Public class - MyDeskMenu"

    public class MyDeskMenu : System.Web.UI.Page
    {
        #region "Methods"

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Left empty; the page sets no state and reads no request values.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
        }

        protected override void OnInit(System.EventArgs e)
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
            this.Load += new System.EventHandler(this.Page_Load);
        }

        #endregion

        #endregion


    }

    #endregion
}
