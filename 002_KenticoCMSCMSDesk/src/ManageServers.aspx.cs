/*
 * Lists staging target servers in a query-bound grid and hosts the per-row delete and
 * complete-synchronization commands. Page_Load checks the read permission, localizes the header,
 * the button and the first three column headers, and points the grid at the
 * CMS.SyncServer.SelectList query through DisplayServers. dtg_ItemDataBound adds a client-side
 * confirmation and a tooltip to each row's delete button. Both row commands require the Publish
 * permission. Creating a server requires ManageServers and sends the user to EditServer.aspx in
 * insert mode.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.Staging;

namespace Kentico.CMS.CMSDesk
{
    public class ManageServers : System.Web.UI.Page
    {
        #region "Variables"

        /// <summary>
        /// Localized hint strings set in Page_Load; deleteHint becomes the tooltip of each row's
        /// delete button.
        /// </summary>
        protected string editHint = null;
        protected string completesync = null;
        protected string deleteHint = null;

        #endregion

        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.ImageButton btnDelete;
        protected Button btnCompleteSync;
        protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Button btnNew;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;

        #endregion

        #region "Page Events"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnNew.Click += new System.EventHandler(this.btnNew_Click);
            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Include the initialization of the page's components
            this.InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ReadServers"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "ReadServers");
                return;
            }

            this.lblHeader.Text = ResMan.GetString("StagingManageServers.Header");
            editHint = ResMan.GetString("StagingManageServers.EditHint");
            deleteHint = ResMan.GetString("StagingManageServers.DeleteHint");
            completesync = ResMan.GetString("StagingManageServers.CompleteSync");
            this.btnNew.Text = ResMan.GetString("StagingManageServers.New");
            // Emits a hidden input with id confirmationText that holds the localized delete
            // confirmation for the page's client script.
            this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("StagingManageServers.ConfirmDelete") + "\">";

            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("StagingManageServers.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("StagingManageServers.Server");
            // The nobr tag keeps the long header on one line.
            QueryDataGrid1.Columns[2].HeaderText = "<nobr>" + ResMan.GetString("StagingManageServers.CompleteSynchronization") + "</nobr>";

            DisplayServers();
        }

        public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "Publish"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "Publish");
                return;
            }
            // CommandArgument carries the row's server ID, so for example "5" deletes server 5.
            int iRowID = int.Parse(System.Convert.ToString(e.CommandArgument));
            GeneralConnection gc = new GeneralConnection();
            DataClass dc = null;
            string code = "";

            gc.ConnectionString = Functions.GetConnectionString();
            dc = new DataClass("cms.syncserver", iRowID, gc);
            // The record is read first so its name can go into the event log; an ID with no record
            // skips the delete and the log entry and only reloads the page.
            if (!dc.IsEmpty())
            {
                code = System.Convert.ToString(dc.GetValue("servername"));

                SyncTaskManager stMan = new SyncTaskManager(new TreeProvider());
                stMan.DeleteServer(iRowID);
                Functions.LogEvent("I", "CMS-ContentStaging", "DELETESERVER", 0, "", code);
            }

            // Redirecting to the same URL reloads the list without the deleted server, so a
            // browser refresh then repeats a GET rather than the delete postback.
            this.Response.Redirect(this.Page.Request.Url.ToString());
        }

        public void CompleteSynchronization(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "Publish"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "Publish");
                return;
            }
            SyncTaskManager stMger = new SyncTaskManager(new TreeProvider());

            // Prepares a complete synchronization, approves it for the server given in
            // CommandArgument, then runs the synchronization client for that same server ID.
            stMger.PrepareCompleteSync();
            stMger.ApproveCompleteSync(System.Convert.ToInt32(e.CommandArgument));

            SyncClient syncClient = new SyncClient();
            syncClient.RunSynchronization(System.Convert.ToInt32(e.CommandArgument), false);
        }

        #endregion

        #region "Button Click events"

        private void btnNew_Click(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ManageServers"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "ManageServers");
                return;
            }

            // An id of 0 makes EditServer.aspx open in insert mode.
            this.Response.Redirect("EditServer.aspx?id=0");
        }

        #endregion

        #region "DisplayServers"

        private void DisplayServers()
        {
            GeneralConnection g = new GeneralConnection();
            g.ConnectionString = Functions.GetConnectionString();
            // The grid gets its own connection and the query name here; no rows are bound in this
            // method.
            this.QueryDataGrid1.GeneralConnection = g;
            this.QueryDataGrid1.QueryName = "CMS.SyncServer.SelectList";
        }

        #endregion

        #region "Grid itemdatabound Event"

        private void dtg_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            ImageButton btn = null;
            // Only data rows carry the delete button, so header, footer and other row types are
            // skipped.
            if ((e.Item.ItemType == ListItemType.AlternatingItem | e.Item.ItemType == ListItemType.Item))
            {
                btn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // Returning the script's result lets a false answer from ConfirmDelete cancel the
                // postback for that click.
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", deleteHint);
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
