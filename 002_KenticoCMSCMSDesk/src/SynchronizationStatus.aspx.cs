/*
 * Shows the synchronization log rows for one staging task in a grid, one row per server with its
 * last attempt and result. Page_Load checks ReadStaging, localizes the three column headers and
 * calls DisplayStatus. DisplayStatus filters the query by the TaskID query string, and GetResult
 * turns an empty result into a localized OK text.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class SynchronizationStatus : System.Web.UI.Page
    {
        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;

        #endregion

        #region "Page events"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Include the initialization of the page's components
            this.InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ReadStaging"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "ReadStaging");
                return;
            }

            this.lblHeader.Text = ResMan.GetString("StagingSynchronizationStatus.Header");

            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("SynchronizationStatus.Server");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("SynchronizationStatus.LastAttempt");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("SynchronizatonStatus.Result");

            DisplayStatus();
        }

        #endregion

        #region "Display status"

        private void DisplayStatus()
        {
            int taskID = 0;
            // TryParse leaves taskID at 0 when TaskID is missing or is not a number, so the filter
            // always gets a number; for example TaskID=15 gives SyncTaskID=15.
            int.TryParse(Request.QueryString["TaskID"], out taskID);

            this.QueryDataGrid1.QueryName = "cms.synclog.selectstatus";
            // Only an int is appended, so the condition holds nothing but the column name, the
            // equals sign and digits with a possible minus sign.
            this.QueryDataGrid1.WhereCondition = "SyncTaskID=" + taskID;
        }

        /// <summary>
        /// Takes a raw result value: DBNull, null or empty text means the attempt succeeded and
        /// yields the localized OK, while any other text, such as an error message, is returned
        /// unchanged.
        /// </summary>
        protected string GetResult(object result)
        {
            if (result != System.DBNull.Value && (System.Convert.ToString(result) + "") != "")
            {
                return System.Convert.ToString(result);
            }
            else
            {
                return ResMan.GetString("SynchronizationStatus.OK");
            }
        }

        #endregion

        protected override void OnInit(System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
