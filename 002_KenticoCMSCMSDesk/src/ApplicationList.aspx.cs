/*
 * Lists applications in a QueryDataGrid and handles deleting them, all behind "CMS.MetaDesigner"
 * permission checks. Page_Load checks Read access and localizes the grid and messages, and on the
 * first visit it points the grid at its list query. Each data row's delete button asks for
 * confirmation in the browser before posting back. DeleteItem then refuses to delete an
 * application that still owns classes. Otherwise it removes the record, clears the metadata caches
 * and deletes the application's metadata folder.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.CMSControls;
using Kentico.CMS.EventLog;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

using System.IO;

namespace Kentico.CMS.CMSDesk
{
    public class ApplicationList : System.Web.UI.Page
    {

        protected string editHint;
        protected string deleteHint;
        protected QueryDataGrid QueryDataGrid1;
        protected Literal ltlConfirmScript;
        protected Label lblHeader;
        protected Literal ltlScript;
        protected ImageButton btnDelete;
        protected Label lblError;

        #region "Web Form Designer generated code"

        private object designerPlaceholderDeclaration;

        //'This call is required by the Web Form Designer.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.QueryDataGrid1.ItemDataBound += this.dtg_ItemDataBound;
        }

        private void Page_Init(object sender, EventArgs e)
        {
            //'Required for Web Form Designer support
            InitializeComponent();
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            // Check permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            editHint = ResMan.GetString("ApplicationList.EditHint");
            deleteHint = ResMan.GetString("ApplicatoinList.DeleteHint");
            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ApplicationList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ApplicationList.ApplicationDisplayName");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ApplicationList.ApplicationName");
            // The confirmation text is placed in a hidden input with the id confirmationText,
            // which puts the localized message into the page for client script.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("ApplicationList.ConfirmDelete") + "\">";

            lblHeader.Text = ResMan.GetString("ApplicationList.Header");

            if (!this.Page.IsPostBack)
            {
                // The grid is set up only on the first visit; on postbacks it is left as it is.
                DisplayApplications();

            }

        }


        public void DeleteItem(System.Object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }
            // The row's CommandArgument carries the application ID. A value that is not an integer
            // makes int.Parse throw.
            int appID = int.Parse(Convert.ToString(e.CommandArgument));
            GeneralConnection connection = new GeneralConnection();

            // Check for existing classes belonging to the application to be deleted
            DataSet objSelectClassesOfApplication = connection.ExecuteQuery("cms.class.selectclassesofapplication", null, " applicationid = " + appID);
            // Deleting stops if any class still refers to this application. The error text is set
            // and nothing is removed.
            if (objSelectClassesOfApplication.Tables[0].Rows.Count > 0)
            {
                lblError.Text = ResMan.GetString("ApplicationList.ErrorExistingClasses");
                return;
            }

            connection.ConnectionString = Functions.GetConnectionString();
            DataClass app = new DataClass("cms.application", appID, connection);
            // Get application name before delete
            string applicationName = Convert.ToString((app.GetValue("ApplicationName")));
            app.Delete();
            MetadataProvider.ClearMetadata();
            // Both metadata caches are cleared, so the removed application no longer shows up in
            // cached data.
            ClassInformationProvider.ClearMetadata();

            // Try to delete application metadatas
            try
            {
                // The folder is deleted recursively, and any exception, such as a missing folder,
                // is swallowed, so the reload script below is still emitted.
                Directory.Delete(Functions.GetMetadataPath() + "\\" + applicationName, true);
            }
            catch { }


            // Reload whole pane
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += " Reload(); ";
            ltlScript.Text += "</script>";

        }


        private void DisplayApplications()
        {
            GeneralConnection connection = new GeneralConnection();
            connection.ConnectionString = Functions.GetConnectionString();
            QueryDataGrid1.GeneralConnection = connection;
            // This method only gives the grid a connection and a query name; it fetches no data
            // itself.
            QueryDataGrid1.QueryName = "CMS.Application.SelectList";

        }

        private void dtg_ItemDataBound(System.Object sender, DataGridItemEventArgs e)
        {
            System.Web.UI.WebControls.ImageButton btnDel = null;
            // Only data rows hold a delete button. Header, footer and other row types are skipped,
            // so FindControl is not called on them.
            if (((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem)))
            {
                // Get the delete control
                btnDel = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // When the onclick handler returns false, the browser cancels the click, so no
                // postback reaches DeleteItem unless the user confirms.
                btnDel.Attributes.Add("OnClick", @"return ConfirmDelete();");
                btnDel.Attributes.Add("title", deleteHint);
            }

        }
    }
}
