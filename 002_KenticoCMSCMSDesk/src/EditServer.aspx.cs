/*
 * Adds or edits one staging target server record (name and URL) in CMS.SyncServer. Page_Load
 * checks the read permission and takes the server ID from the id query string, where an empty
 * value gives 0 and selects insert mode. It then localizes the labels and, on the first request
 * for an existing server, fills the form from the record. On a postback btnOK_Click runs after
 * Page_Load, so it relies on serverID already being set there. It checks the manage permission,
 * rejects empty fields and names held by another server, then inserts or updates and returns to
 * ManageServers.aspx, while validation messages are joined into one string shown in lblError.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class EditServer : System.Web.UI.Page
    {
        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblServerID;
        protected System.Web.UI.WebControls.Label lblServerIDValue;
        protected System.Web.UI.WebControls.Label lblServerName;
        protected System.Web.UI.WebControls.TextBox txtServerName;
        protected System.Web.UI.WebControls.Label lblServerURL;
        protected System.Web.UI.WebControls.TextBox txtServerURL;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;

        #endregion

        #region "Variables"

        /// <summary>
        /// Current server ID, where 0 means a new server; it is reset from the query string on
        /// every request in Page_Load, before any button handler reads it.
        /// </summary>
        protected int serverID = 0;

        #endregion

        #region "Page events"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Include the initialization of the page's components
            this.InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            // Viewing the form needs ReadServers, while saving also checks ManageServers in
            // btnOK_Click.
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ReadServers"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "ReadServers");
                // The return keeps the rest of Page_Load from running if the redirect call comes
                // back.
                return;
            }

            GeneralConnection gc = null;
            DataClass dc = null;

            // Appending an empty string turns a missing parameter (null) into an empty string, so
            // both ?id= and no id give 0; for example ?id=7 edits server 7.
            if ((Request.QueryString["id"] + "") != "")
            {
                serverID = int.Parse(Request.QueryString["id"] + "");
            }
            else
            {
                serverID = 0;
            }

            // texty
            if (serverID == 0)
            {
                this.lblHeader.Text = ResMan.GetString("StagingEditServer.HeaderInsert");
            }
            else
            {
                this.lblHeader.Text = ResMan.GetString("StagingEditServer.HeaderEdit");
            }

            this.lblServerID.Text = ResMan.GetString("StagingEditServer.ServerID");
            this.lblServerName.Text = ResMan.GetString("StagingEditServer.ServerName");
            this.lblServerURL.Text = ResMan.GetString("StagingEditServer.ServerURL");
            this.btnCancel.Text = ResMan.GetString("StagingEditServer.Cancel");
            this.btnOK.Text = ResMan.GetString("StagingEditServer.OK");

            // Fields are loaded only on the first request; on a postback the text boxes keep what
            // the user typed, which btnOK_Click then saves.
            if (!this.Page.IsPostBack & serverID != 0)
            {
                // naplni formular udajami zo servera             
                gc = new GeneralConnection(Functions.GetConnectionString());
                dc = new DataClass("CMS.SyncServer", serverID, gc);

                this.lblServerIDValue.Text = System.Convert.ToString(dc.GetValue("ServerID"));
                this.txtServerName.Text = System.Convert.ToString(dc.GetValue("ServerName"));
                this.txtServerURL.Text = System.Convert.ToString(dc.GetValue("ServerURL"));
            }
            else
            {
                // Shown for a new server and on every postback.
                this.lblServerIDValue.Text = ResMan.GetString("EditServer.NoServerIDValue");
            }
        }

        #endregion

        #region "Button click events"

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Leaves without saving and without running any validation.
            this.Response.Redirect("ManageServers.aspx");
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.ContentStaging", "ManageServers"))
            {
                Functions.RedirectToAccessDenied("CMS.ContentStaging", "ManageServers");
                return;
            }

            // Each failed check appends a localized message plus a space; an empty strError at the
            // end means every check passed.
            string strError = "";
            GeneralConnection gc = null;
            // One query parameter, with its name in column 0 and its value in column 1.
            string[,] pars = new string[1, 3];
            DataRow dr = null;
            DataSet ds = null;
            DataClass dc = null;

            // Check empty fields
            if ((txtServerName.Text.Trim() + "") == "")
            {
                strError += ResMan.GetString("ServerEdit.ErrorEmptyServerName") + " ";
            }

            if ((txtServerURL.Text.Trim() + "") == "")
            {
                strError += ResMan.GetString("ServerEdit.ErrorEmptyServerURL") + " ";
            }

            // Check duplicities
            if ((strError + "") == "")
            {
                pars[0, 0] = "@ServerName";
                pars[0, 1] = txtServerName.Text.Trim();

                gc = new GeneralConnection(Functions.GetConnectionString());
                // Opened once here and shared by the name lookup and the insert or update, then
                // closed after both.
                gc.DataConnection.Open();


                ds = gc.ExecuteQuery("CMS.SyncServer.SelectByServerName", pars);
                // For a new server any existing row with the same name is a conflict.
                if (serverID == 0)
                {
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        strError += ResMan.GetString("ServerEdit.ErrorExistingServerName") + " ";
                    }
                }
                else
                {
                    // If "ServerName" changed, do not allow that it already exists
                    foreach (DataRow dr_loopVariable in ds.Tables[0].Rows)
                    {
                        dr = dr_loopVariable;
                        // A row with this name but a different ServerID is a conflict, while the
                        // server's own row passes, so saving without renaming works; each
                        // conflicting row appends the message again.
                        if (System.Convert.ToInt32(dr["ServerID"]) != serverID)
                        {
                            strError += ResMan.GetString("ServerEdit.ErrorExistingServerName") + " ";
                        }
                    }
                }


                if ((strError + "") == "")
                {
                    if (serverID == 0)
                    {
                        dc = new DataClass("CMS.SyncServer", gc);
                        dc.SetValue("ServerName", txtServerName.Text);
                        dc.SetValue("ServerURL", txtServerURL.Text);
                        dc.Insert();

                        // Empty the form
                        this.txtServerName.Text = "";
                        this.txtServerURL.Text = "";

                        ResMan.GetString("ServerEdit.ChangesInserted");
                    }
                    else
                    {
                        dc = new DataClass("CMS.SyncServer", serverID, gc);
                        dc.SetValue("ServerName", txtServerName.Text);
                        dc.SetValue("ServerURL", txtServerURL.Text);
                        dc.Update();

                        ResMan.GetString("ServerEdit.ChangesSaved");
                    }
                }

                gc.DataConnection.Close();
            }

            // Show error message
            if ((strError + "") != "")
            {
                this.lblError.Text = strError;
                this.lblError.Visible = true;
            }
            else
            {
                // Only a run with no errors reaches this redirect; otherwise the page re-renders
                // showing the messages and the entered values.
                this.Response.Redirect("ManageServers.aspx");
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
