/*
 * Dialog page that attaches roles to the workflow step named by the "stepid" query value.
 * Page_Load checks read permission, reads the step ID and sets localized captions. The search
 * button fills the list with roles whose display name contains the typed text. OK checks modify
 * permission, runs one add-role query per selected role over a single open connection, records the
 * step ID in session and emits the closing script. Cancel emits the same script without saving
 * anything.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class AddStepRole : System.Web.UI.Page
    {
        protected int stepID = 0;
        protected String mtitle = null;
        protected Label lblHeader;
        protected TextBox txtSearch;
        protected Button btnSearch;
        protected ListBox lstItems;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;
        
        private void Page_Load(object sender, System.EventArgs e)
        {
            #region "Security checks"

            // Check read permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            #endregion

            // Prefixing "" turns a missing value into "", so int.Parse throws FormatException when
            // stepid is absent or not numeric. This runs on every request, postbacks included, and
            // Load fires before click handlers, so stepID is set by the time btnOK_Click reads it.
            stepID = int.Parse("" + Request.QueryString["stepid"]);

            // Localization support
	        lblHeader.Text = ResMan.GetString("AddStepRole.Header");
	        btnSearch.Text = ResMan.GetString("AddStepRole.SearchButton");
	        btnOK.Text = ResMan.GetString("AddStepRole.OK");
	        btnCancel.Text = ResMan.GetString("AddStepRole.Cancel");
	        // The title text is kept in a field rather than assigned to any control on this page.
	        mtitle = ResMan.GetString("AddStepRole.Title");
        }

        private void btnSearch_Click(object sender, System.EventArgs e)
        {
            GeneralConnection GC = new GeneralConnection();
            DataSet DS = null;

            GC.ConnectionString = Functions.GetConnectionString();
            // Apostrophes are doubled so the term stays inside the N'...' literal, for example
            // O'Neil becomes O''Neil. The % on both sides gives a substring match, so an empty
            // search box matches every role. Results are sorted by RoleDisplayName.
            DS = GC.ExecuteQuery("CMS.Role.SelectList", null, " RoleDisplayName LIKE N'%" + txtSearch.Text.Replace("'", "''") + "%' ", "RoleDisplayName");
            
            // Only the first table of the result is bound: names are shown and RoleID becomes each
            // item's value.
            lstItems.DataSource = DS.Tables[0];
            lstItems.DataTextField = "RoleDisplayName";
            lstItems.DataValueField = "RoleID";
            lstItems.DataBind();
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            #region "Security checks"

            // Check item modify permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            #endregion

            ListItem li = null;
            GeneralConnection gc = Functions.GetTreeProvider().Connection;
            // Each row is one parameter, with the name in column 0 and the value in column 1; the
            // third column is left unset. Row 0 holds the step for the whole loop, and row 1 is
            // overwritten for each role.
            object[,] param = new object[2, 3];
            param[0, 0] = "@stepID";
            param[0, 1] = stepID;

            // The connection is opened once so that every insert in the loop shares it, and it is
            // closed after the last one.
            gc.DataConnection.Open();
            foreach (ListItem tempLoopVar_li in lstItems.Items)
            {
                li = tempLoopVar_li;
                if (li.Selected)
                {
                    param[1, 0] = "@RoleID";
                    param[1, 1] = li.Value;
                    gc.ExecuteQuery("CMS.WorkflowStep.AddRole", param);
                }
            }
            gc.DataConnection.Close();
            // Stores the step ID under the session key WorkflowRefreshID; nothing in this page
            // reads it back.
            Session.Add("WorkflowRefreshID", stepID);

            CloseWindow();
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            CloseWindow();
        }

        private void CloseWindow()
        {
            // The emitted block calls the client function CloseAndRefresh, which has to exist in
            // the rendered page for the dialog to close.
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += " CloseAndRefresh(); ";
            ltlScript.Text += "</script>";
        }

        #region "Web Form Designer generated code"

        private System.Object designerPlaceholderDeclaration;

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Handlers are attached here, before base.OnInit, because this is the only place they are
        /// wired for each new page instance.
        /// </summary>
        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
            this.btnSearch.Click += new System.EventHandler(btnSearch_Click);
            this.btnOK.Click += new System.EventHandler(btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(btnCancel_Click);
        }

        #endregion
    }
}
