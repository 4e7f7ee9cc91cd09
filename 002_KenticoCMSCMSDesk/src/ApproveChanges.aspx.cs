/*
 * Staging page that lists synchronization tasks not yet marked successful and lets a user approve
 * and synchronize the selected tasks, approve and synchronize all tasks, or delete the selected
 * tasks. Page_Load checks the CMSStagingLogChanges setting and the ReadStaging permission, then
 * localizes the grid and the buttons. The button handlers act on the rows checked in the grid.
 * TaskPreRender reloads the grid last, so it shows their changes. Each button handler ends by
 * emitting a script that makes the browser reload the page.
 */
using System;
using System.Configuration;
using System.Data;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.Staging;


namespace Kentico.CMS.CMSDesk
{
    public class ApproveChanges : System.Web.UI.Page
    {
        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Button btnSyncSelected;
        protected System.Web.UI.WebControls.Button btnSyncAll;
        protected System.Web.UI.WebControls.Button btnDeleteSelected;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Panel PanelGrid;

        #endregion


        #region "Variables"

        /// <summary>
        /// Holds the localized not-logged message. It is set only when change logging is off and
        /// otherwise keeps its empty default.
        /// </summary>
        protected string choose = "";

        #endregion


        #region "Page event handlers"


        /// <summary>
        /// Wires Load, PreRender and the three button Click handlers before the base initialization
        /// runs, so that postback events reach these handlers.
        /// </summary>
        override protected void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

  
        /// <summary>
        /// Initialize the components
        /// </summary>            
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            this.PreRender += new EventHandler(TaskPreRender);
            this.btnSyncSelected.Click += new EventHandler(btnSyncSelected_Click);
            this.btnSyncAll.Click += new EventHandler(btnSyncAll_Click);
            this.btnDeleteSelected.Click += new EventHandler(btnDeleteSelected_Click);
        }


        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }


        /// <summary>
        /// Handles the page load event.
        /// </summary>
        void Page_Load(object sender, EventArgs e)
        {
            // Cleared on every request, so a reload script appended by a button handler runs only
            // in the response to that click.
            ltlScript.Text = "";
                        
            // get header text and set headers of grid columns
            lblHeader.Text = ResMan.GetString("StagingApproveChanges.Header");

            // Only if change logging is enabled
            bool loggingEnabled = false;
            if (ConfigurationSettings.AppSettings["CMSStagingLogChanges"] != null)
            {
                string value = ConfigurationSettings.AppSettings["CMSStagingLogChanges"];
                // The setting is trimmed of spaces and compared in lower case, so a value such as
                // " True " enables the page. Any other value, or a missing key, leaves
                // loggingEnabled false.
                if (value.Trim(' ').ToLower() == "true")
                {
                    // The ReadStaging permission is checked only when logging is enabled. Without
                    // that permission the user is redirected and the rest of the setup is skipped.
                    if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ReadStaging"))
                    {
                        Functions.RedirectToAccessDenied("CMS.ContentStaging", "ReadStaging");
                        return;
                    }

                    loggingEnabled = true;
                    PanelGrid.Visible = true;

                    btnSyncAll.Text = ResMan.GetString("StagingApproveChanges.SyncAll");
                    btnSyncSelected.Text = ResMan.GetString("StagingApproveChanges.SyncSelected");
                    btnDeleteSelected.Text = ResMan.GetString("StagingApproveChanges.DeleteSelected");

                    // Column headers are set by position, so the grid's markup must keep the
                    // checkbox, title, type and status columns in this order.
                    QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("StagingApproveChanges.Synchronize");
                    QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("StagingApproveChanges.TaskTitle");
                    QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("StagingApproveChanges.TaskType");
                    QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("StagingApproveChanges.TaskStatus");                    
                }
            }
            // Hides the grid and exposes the not-logged message through choose.
            if (!loggingEnabled)
            {
                PanelGrid.Visible = false;
                choose = ResMan.GetString("StagingApproveChanges.NotLogged");
            }
        }
        
        /// <summary>
        /// Display not succesful tasks.
        /// </summary>
        private void DisplayTasks()
        {
            // Update datagrid
            GeneralConnection cn = new GeneralConnection();
            // Binds a fresh connection and the named query to the grid and reloads it on each
            // call, so the list always comes from the database.
            cn.ConnectionString = Functions.GetConnectionString();
            QueryDataGrid1.GeneralConnection = cn;
            QueryDataGrid1.QueryName = "CMS.SyncTask.SelectNotSuccessful";
            QueryDataGrid1.ReloadData();
        }




        /// <summary>
        /// PreRender runs after the Click handlers, so tasks approved or deleted in this postback
        /// are already reflected when the grid reloads.
        /// </summary>
        protected void TaskPreRender(object sender, EventArgs e)
        {
            DisplayTasks();
        }

        /// <summary>
        /// Picks a label by precedence: failures first, then new, then approved, else successful.
        /// For example, failedCount 2 with newCount 3 gives FAILED, as a link that opens
        /// SynchronizationStatus.aspx for that task in a new window. All three counts at 0 give
        /// SUCCESSFUL.
        /// </summary>
        protected string GetStatus(object taskId, object failedCount, object newCount, object approvedCount)
        {
            if (Convert.ToInt32(failedCount) != 0)
            {
                return "<a href=\"SynchronizationStatus.aspx?taskId=" + Convert.ToString(taskId) + "\" target=\"_blank\">FAILED</a>";
            }
            else if (Convert.ToInt32(newCount) != 0)
            {
                return "NEW";
            }
            else if (Convert.ToInt32(approvedCount) != 0)
            {
                return "APPROVED";
            }
            else
            {
                return "SUCCESSFUL";
            }
        }




        /// <summary>
        /// Handles the btnSyncSelected.Click event. Approves selected tasks and starts synchronization.
        /// </summary>
        private void btnSyncSelected_Click(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "Publish"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "Publish");
                return;
            }
            

            // Requires the Publish permission before any task status changes.
            SyncTaskManager tm = new SyncTaskManager(new TreeProvider());
            
            // Approve selected tasks
            foreach (DataGridItem dgItem in QueryDataGrid1.Items)
            {
                // Walks the grid rows posted back from the previous render. Rows lacking either
                // the chkSelect checkbox or the ltlTaskID literal are skipped.
                CheckBox self = (CheckBox)dgItem.FindControl("chkSelect");
                Literal ltl = (Literal)dgItem.FindControl("ltlTaskID");

                if ((self != null) && (ltl != null) && self.Checked)
                {                                       
                    // The task ID comes from the literal's text. A non-numeric value makes
                    // Int32.Parse throw, which stops the loop.
                    tm.SetSyncStatus(Int32.Parse(ltl.Text), "APPROVED");
                }
            }

            // Run synch
            SyncClient sync = new SyncClient();
            // Synchronization starts only after every checked row has been set to APPROVED.
            sync.RunSynchronization(true);

            AddRefreshScript();
        }

        
        /// <summary>
        /// Refreshes the containing page.
        /// </summary>
        private void AddRefreshScript()
        {
            // Reload the page
            ltlScript.Text += "<script language=\"javascript\">\r\n";
            // Reassigning the current location makes the browser load the page again as a fresh
            // request.
            ltlScript.Text += "  document.location.href = document.location.href;\r\n";
            ltlScript.Text += "</script>\r\n";
        }


        /// <summary>
        /// Handles the btnSyncAll.Click event. Approves all tasks and starts synchronization.
        /// </summary>
        private void btnSyncAll_Click(object sender, EventArgs e)
        {

            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "Publish"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "Publish");
                return;
            }
            SyncTaskManager tm = new SyncTaskManager(new TreeProvider());            
            // Approves every task through the manager without consulting the grid, so no checkbox
            // selection is needed.
            tm.ApproveAllTasks();

            SyncClient sync = new SyncClient();
            sync.RunSynchronization(false);

            AddRefreshScript();
        }




        /// <summary>
        /// Handles the btnDeleteSelected.Click event. Deletes selected tasks.
        /// </summary>
        private void btnDeleteSelected_Click(object sender, EventArgs e)
        {
            // Deletion needs the separate Delete permission.
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "Delete");
                return;
            }
            
            SyncTaskManager tm = new SyncTaskManager(new TreeProvider());
            
            // Delete selected tasks
            foreach (DataGridItem dgItem in QueryDataGrid1.Items)
            {
                CheckBox self = (CheckBox)dgItem.FindControl("chkSelect");
                Literal ltl = (Literal)dgItem.FindControl("ltlTaskID");

                if ((self != null) && (ltl != null) && self.Checked)
                {
                    // Parsing and deletion errors are swallowed per row, so one failing task does
                    // not stop the remaining checked tasks from being deleted.
                    try
                    {
                        tm.DeleteTask(Int32.Parse(ltl.Text));                        
                    }
                    catch
                    {
                    }
                }
            }

            AddRefreshScript();
        }
        
 
        #endregion
    }
}
