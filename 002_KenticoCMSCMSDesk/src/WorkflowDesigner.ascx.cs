/*
 * Lets a user edit the custom steps of the workflow whose ID is held in view state under
 * "WorkflowID". The step list is filled from the database without the built-in "edit" and
 * "published" steps. Selecting a list item loads that step's names into the text boxes and its
 * roles into the roles list, and view state key "StepID" records which step the form edits, with 0
 * meaning an unsaved new step. Saving updates the step, or inserts it in the published step's
 * place and moves that step one position later, inside one transaction; the up and down buttons
 * swap StepOrder with a list neighbour in the same way. Each handler that changes data first
 * checks a CMS.MetaDesigner permission and redirects to the access-denied page when it is missing.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// User control whose state between postbacks lives in view state ("WorkflowID", "StepID") and
    /// in the list boxes' own view state.
    /// </summary>
    public class WorkflowDesigner : System.Web.UI.UserControl
    {
        protected Label lblErrorMessage;
        protected Label lblInfo;
        protected Button btnOK;
        /// <summary>
        /// Receives a hidden span with the delete confirmation text on each load.
        /// </summary>
        protected Literal ltlConfirmText;
        /// <summary>
        /// Receives the alert script from ShowMessage; cleared on each load so an alert shows only
        /// once.
        /// </summary>
        protected Literal ltlScript;
        protected Label lblSteps;
        protected ListBox lstSteps;
        protected ImageButton btnUpStep;
        protected ImageButton btnDownStep;
        protected ImageButton btnNewStep;
        protected ImageButton btnDeleteStep;
        protected Label lblStepDisplayName;
        protected TextBox txtStepDisplayName;
        protected Label lblStepName;
        protected TextBox txtStepName;
        protected Label lblStepProperties;
        protected Label lblWorkflowSteps;
        protected Label lblStepEdit;
        protected Label lblStepPublished;
        protected Label lblAllowedRoles;
        protected ListBox lstAllowedRoles;
        protected ImageButton btnAddRole;
        protected ImageButton btnRemoveRole;
        protected Panel pnlRoles;
        /// <summary>
        /// A change to this text box's value posts back as a btnUpdate click, which refreshes the
        /// roles list.
        /// </summary>
        protected TextBox txtUpdate;
        protected Button btnUpdate;
        private object designerPlaceholderDeclaration;


        /// <summary>
        /// Wires server handlers; btnAddRole has none here, because its click is set as client
        /// script in ReloadRoles.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            lstSteps.SelectedIndexChanged += new EventHandler(lstSteps_SelectedIndexChanged);
            btnOK.Click += new EventHandler(btnOK_Click);
            btnNewStep.Click += new ImageClickEventHandler(btnNewStep_Click);
            btnDeleteStep.Click += new ImageClickEventHandler(btnDeleteStep_Click);
            btnUpStep.Click += new ImageClickEventHandler(btnUpStep_Click);
            btnDownStep.Click += new ImageClickEventHandler(btnDownStep_Click);
            btnUpdate.Click += new EventHandler(btnUpdate_Click);
            btnRemoveRole.Click += new ImageClickEventHandler(btnRemoveRole_Click);
            this.PreRender += new EventHandler(Page_PreRender);
        }


        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        private void Page_Load(object sender, System.EventArgs e)
        {
            // Read permission is needed to view the designer at all; the return skips all later
            // setup after the redirect.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            lblWorkflowSteps.Text = ResMan.GetString("WorkflowDesigner.WorkflowSteps");
            lblSteps.Text = ResMan.GetString("WorkflowDesigner.Steps");
            lblStepProperties.Text = ResMan.GetString("WorkflowDesigner.StepProperties");
            lblStepDisplayName.Text = ResMan.GetString("WorkflowDesigner.StepDisplayName");
            lblStepName.Text = ResMan.GetString("WorkflowDesigner.StepName");
            lblStepEdit.Text = ResMan.GetString("WorkflowEdit.EditStepDisplayName");
            lblStepPublished.Text = ResMan.GetString("WorkflowEdit.PublishedStepDisplayName");
            // The confirmation text is rendered hidden under id confirmdelete; the delete button's
            // onclick, set in Page_PreRender, calls confirmDelete().
            ltlConfirmText.Text = "<span id=\"confirmdelete\" style=\"display:none\">" + ResMan.GetString("WorkflowDesigner.ConfirmDelete") + "</span>";
            btnOK.Text = ResMan.GetString("WorkflowDesigner.OK");
            btnDeleteStep.ToolTip = ResMan.GetString("WorkflowDesigner.DeleteStep");
            btnNewStep.ToolTip = ResMan.GetString("WorkflowDesigner.NewStep");
            btnUpStep.ToolTip = ResMan.GetString("WorkflowDesigner.StepUp");
            btnDownStep.ToolTip = ResMan.GetString("WorkflowDesigner.StepDown");
            lblAllowedRoles.Text = ResMan.GetString("WorkflowDesigner.AllowedRoles");
            btnAddRole.ToolTip = ResMan.GetString("WorkflowDesigner.AddRole");
            btnRemoveRole.ToolTip = ResMan.GetString("WorkflowDesigner.RemoveRole");

            // Labels keep their text in view state, so messages are cleared here to keep an
            // earlier error or info from showing again after a postback.
            lblErrorMessage.Text = "";
            ltlScript.Text = "";
            lblInfo.Text = "";
            // onpropertychange is a legacy Internet Explorer event; it makes any change to
            // txtUpdate post back through btnUpdate.
            txtUpdate.Attributes.Add("onpropertychange", this.Page.GetPostBackEventReference(btnUpdate));

            // Seeds StepID as 0, the value every method treats as "no saved step".
            if (ViewState["StepID"] == null)
            {
                ViewState["StepID"] = 0;
            }

            // The list is filled from the database only on first load; postbacks rely on the
            // list's view state. With WorkflowID 0 the list stays empty.
            if (!this.Page.IsPostBack & (WorkflowID != 0))
            {
                ReloadSteps();
            }
        }


        /// <summary>
        /// Workflow ID - workflow edited.
        /// </summary>
        public int WorkflowID
        {
            // Stores 0 on first read, so an unset workflow reads as 0, not null.
            get
            {
                if (ViewState["WorkflowID"] == null)
                {
                    ViewState["WorkflowID"] = 0;
                }
                return Convert.ToInt32(ViewState["WorkflowID"]);
            }
            set
            {
                ViewState["WorkflowID"] = value;
            }
        }


        private void lstSteps_SelectedIndexChanged(object sender, EventArgs e)
        {
            LoadSelectedStep();
        }


        /// <summary>
        /// Validates the names, then updates the current step or inserts a new one, and reloads the
        /// list so the saved step stays selected.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            DataClass dc = null;
            int stepId = 0;
            string errorMsg = null;

            GeneralConnection connection = Functions.GetTreeProvider().Connection;

            // StepID 0 means the form holds a new, unsaved step, so the save is an insert.
            if (ViewState["StepID"] != null)
            {
                stepId = Convert.ToInt32(ViewState["StepID"]);
            }
            else
            {
                stepId = 0;
            }

            // Inserting needs Create permission; updating needs Modify.
            if (stepId == 0 && !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                return;
            }

            if (stepId != 0 && !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // Trimmed values are written back so the form shows exactly what is saved.
            txtStepName.Text = txtStepName.Text.Trim();
            txtStepDisplayName.Text = txtStepDisplayName.Text.Trim();

            // errorMsg starts as null, and += treats null as empty, so messages accumulate; blank
            // name and display name give two messages in a row.
            if ((txtStepName.Text + "") == "")
            {
                errorMsg += ResMan.GetString("WorkflowDesigner.ErrorEmptyStepName");
            }
            if ((txtStepDisplayName.Text + "") == "")
            {
                errorMsg += ResMan.GetString("WorkflowDesigner.ErrorEmptyStepDisplayName");
            }
            // Names are compared in lower case, so "Edit" or "PUBLISHED" are also refused; these
            // are the built-in steps ReloadSteps hides.
            if (txtStepName.Text.ToLower() == "edit")
            {
                errorMsg += ResMan.GetString("WorkflowDesigner.ErrorStepNameEdit");
            }
            if (txtStepName.Text.ToLower() == "published")
            {
                errorMsg += ResMan.GetString("WorkflowDesigner.ErrorStepNamePublished");
            }

            // The duplicate-name check runs only when the basic checks passed.
            if ((errorMsg + "") == "")
            {
                // Single quotes are doubled so the name stays inside the SQL string literal of the
                // where condition; the search is limited to this workflow.
                DataSet ds = connection.ExecuteQuery("CMS.WorkflowStep.selectworkflowsteps", (object[,])null, " StepName = '" + txtStepName.Text.Replace("'", "''") + "' AND WorkflowID = " + WorkflowID);
                DataRow dr = null;

                //if adding - checks if there is not record with same stepname
                if (stepId == 0)
                {
                    // Any existing row with this name in the workflow blocks an insert.
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        errorMsg = errorMsg + ResMan.GetString("WorkflowDesigner.ErrorExistingStepName") + " ";
                    }
                }
                //if updating - checks if there is not other record with same stepname
                else
                {
                    // A row with the same StepID is the step being edited; each row with a
                    // different StepID appends the duplicate message once.
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        dr = row;
                        if (Convert.ToInt32(dr["StepID"]) != stepId)
                        {
                            errorMsg = errorMsg + ResMan.GetString("WorkflowDesigner.ErrorExistingStepName") + " ";
                        }
                    }
                }
            }

            // On any error the message is shown and nothing is saved.
            if ((errorMsg + "") != "")
            {
                lblErrorMessage.Text = errorMsg;
                return;
            }

            // standard step - update or insert
            if (ViewState["StepID"] != null && Convert.ToInt32(ViewState["StepID"]) != 0)
            {
                // An update changes only the two names; StepOrder is untouched.
                dc = new DataClass("cms.workflowstep", Convert.ToInt32(ViewState["StepID"]), Functions.GetTreeProvider().Connection);
                dc.SetValue("StepDisplayName", txtStepDisplayName.Text);
                dc.SetValue("StepName", txtStepName.Text);
                dc.Update();
            }
            else
            {
                // Each parameter row holds the name at index 0 and the value at index 1; the third
                // slot is left unset.
                object[,] pars = new object[1, 3];
                pars[0, 0] = "@WorkflowID";
                pars[0, 1] = WorkflowID;

                // get step id
                int insertBeforeStepId = Convert.ToInt32(connection.ExecuteQuery("cms.workflowstep.selectpublishedstep", pars).Tables[0].Rows[0]["StepID"]);
                // The published step of this workflow is loaded so the new step can take its
                // position.
                DataClass insertBeforeStep = new DataClass("cms.workflowstep", insertBeforeStepId, connection);

                // new step
                dc = new DataClass("cms.workflowstep", connection);
                dc.SetValue("StepDisplayName", txtStepDisplayName.Text);
                dc.SetValue("StepName", txtStepName.Text);
                dc.SetValue("WorkflowID", WorkflowID);
                // The new step takes the published step's order and the published step moves one
                // later; with published at 4, the new step gets 4 and published becomes 5.
                dc.SetValue("StepOrder", insertBeforeStep.GetValue("StepOrder"));

                insertBeforeStep.SetValue("StepOrder", Convert.ToInt32(insertBeforeStep.GetValue("StepOrder")) + 1);

                // perform a single transaction
                connection.DataConnection.Open();
                // The order shift and the insert commit together; if either fails the transaction
                // is rolled back, the connection closed and the exception rethrown.
                connection.DataConnection.BeginTransaction();
                try
                {
                    insertBeforeStep.Update();
                    dc.Insert();
                }
                catch (Exception ex)
                {
                    connection.DataConnection.RollbackTransaction();
                    connection.DataConnection.Close();
                    throw ex;
                }
                connection.DataConnection.CommitTransaction();
                connection.DataConnection.Close();
                
                // Storing the new ID lets ReloadSteps select the saved step and lets ReloadRoles
                // enable the roles panel.
                ViewState["StepID"] = Convert.ToInt32(dc.GetValue("StepID"));
            }

            lblInfo.Text = ResMan.GetString("WorkflowDesigner.ChangesSaved");
            // Rebuilding the list also replaces the "0" placeholder item with the saved step.
            ReloadSteps();
        }


        /// <summary>
        /// Adds a placeholder list item with value "0" for a step not yet saved; only one may exist
        /// at a time.
        /// </summary>
        private void btnNewStep_Click(object sender, ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // Check if the new item is not already in the list
            for (int i = 0; i <= lstSteps.Items.Count - 1; i++)
            {
                if (lstSteps.Items[i].Value == "0")
                {
                    ShowMessage(ResMan.GetString("WorkflowDesigner.ErrorCannotCreateAnotherNewAttribute"));
                    return;
                }
            }

            // Clears the form for the new step; ReloadRoles then disables the roles panel because
            // StepID is 0.
            ViewState["StepID"] = 0;
            txtStepName.Text = "";
            txtStepDisplayName.Text = "";
            lstSteps.Items.Add(new ListItem(ResMan.GetString("WorkflowDesigner.NewItem"), "0"));
            lstSteps.SelectedIndex = lstSteps.Items.Count - 1;
            ReloadRoles();
        }


        /// <summary>
        /// Rebuilds the step list from the database, keeps the selection on StepID when that step
        /// is still listed, and reloads the roles. The up and down buttons swap a step with its
        /// list neighbour, so this list order is what they treat as step order.
        /// </summary>
        private void ReloadSteps()
        {
            DataSet ds = Functions.GetTreeProvider().Connection.ExecuteQuery("cms.workflowstep.selectworkflowsteps", (object[,])null, " stepname <> 'edit' and stepname <> 'published' and workflowid = " + WorkflowID);
            DataRow dr = null;
            bool boolIsSame = false;

            // Clearing also drops any unsaved "0" placeholder.
            lstSteps.Items.Clear();
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                dr = row;

                lstSteps.Items.Add(new ListItem(Convert.ToString(dr["StepDisplayName"]), Convert.ToInt32(dr["StepID"]).ToString()));
                // Restores the selection of the step the form was editing.
                if (Convert.ToInt32(ViewState["StepID"]) == Convert.ToInt32(dr["StepID"]))
                {
                    lstSteps.SelectedValue = Convert.ToInt32(ViewState["StepID"]).ToString();
                    boolIsSame = true;
                }
            }

            // When StepID is not in the list, for example after step 12 was deleted while StepID
            // still held 12, the first step is selected and loaded.
            if (!boolIsSame && (lstSteps.Items.Count > 0))
            {
                lstSteps.SelectedIndex = 0;
                LoadSelectedStep();
            }

            // An empty list resets the form to the new-step state.
            if (lstSteps.Items.Count == 0)
            {
                ViewState["StepID"] = 0;
                txtStepName.Text = "";
                txtStepDisplayName.Text = "";
            }

            ReloadRoles();
        }


        /// <summary>
        /// Copies the selected item's ID into StepID and, for a saved step, reads its names from
        /// the database; for the "0" placeholder the text boxes are left as they are.
        /// </summary>
        private void LoadSelectedStep()
        {
            // Nothing is selected from an empty list, so the form and StepID stay unchanged.
            if (lstSteps.Items.Count == 0)
            {
                return;
            }

            int stepId = int.Parse(lstSteps.SelectedItem.Value.ToString());
            DataClass dc = null;

            ViewState["StepID"] = stepId;

            if (stepId != 0)
            {
                dc = new DataClass("cms.workflowstep", stepId, Functions.GetTreeProvider().Connection);

                txtStepDisplayName.Text = Convert.ToString(dc.GetValue("StepDisplayName"));
                txtStepName.Text = Convert.ToString(dc.GetValue("StepName"));
            }

            ReloadRoles();
        }


        /// <summary>
        /// Shows the message as a browser alert on the next render; apostrophes are escaped with a
        /// backslash so the text stays inside the script string. A later call overwrites an earlier
        /// one.
        /// </summary>
        private void ShowMessage(string message)
        {
            ltlScript.Text = "<script language=\"javascript\"> alert('" + message.Replace("'", "\\'") + "'); </script>";
        }


        /// <summary>
        /// Deletes the selected step unless it is still in use, then rebuilds the list.
        /// </summary>
        private void btnDeleteStep_Click(object sender, ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // Delete the selected item
            int id = int.Parse(lstSteps.SelectedValue);
            GeneralConnection conn = Functions.GetTreeProvider().Connection;

            object[,] pars = new object[1, 3];
            pars[0, 0] = "@stepid";
            pars[0, 1] = id;

            DataSet ds = conn.ExecuteQuery("cms.workflowstep.nodescount", pars);

            // The first cell of the count query is the number of records on this step; any count
            // above zero blocks the delete with an alert.
            if (Convert.ToInt32(ds.Tables[0].Rows[0][0]) > 0)
            {
                // Show error message
                ShowMessage(ResMan.GetString("WorkflowDesigner.ErrorStepIsCurrentlyUsed"));
                return;
            }

            object[,] pars2 = new object[1, 3];
            pars2[0, 0] = "@id";
            pars2[0, 1] = id;

            conn.ExecuteQuery("cms.workflowstep.delete", pars2);
            // StepID still holds the deleted ID, so ReloadSteps falls back to selecting the first
            // step.
            ReloadSteps();
        }


        /// <summary>
        /// Moves the selected step one place earlier by swapping its StepOrder with the previous
        /// list item's.
        /// </summary>
        private void btnUpStep_Click(object sender, ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // Nothing to do for an empty list, the first item, or the unsaved placeholder, which
            // has no database row.
            if (lstSteps.Items.Count == 0 || lstSteps.SelectedIndex == 0 || lstSteps.SelectedValue == "0")
            {
                return;
            }

            // load current steps
            int stepId = int.Parse(lstSteps.SelectedValue);
            GeneralConnection conn = Functions.GetTreeProvider().Connection;
            DataClass step = new DataClass("cms.workflowstep", stepId, conn);
            int stepOrder = Convert.ToInt32(step.GetValue("StepOrder"));

            // load previous step
            DataClass prevStep = new DataClass("cms.workflowstep", int.Parse(lstSteps.Items[lstSteps.SelectedIndex - 1].Value), conn);
            int prevStepOrder = Convert.ToInt32(prevStep.GetValue("StepOrder"));

            // change steps
            step.SetValue("StepOrder", prevStepOrder);
            prevStep.SetValue("StepOrder", stepOrder);

            // perform a single transaction
            conn.DataConnection.Open();
            // Both updates succeed or neither does; on failure the transaction is rolled back and
            // the exception rethrown.
            conn.DataConnection.BeginTransaction();
            try
            {
                step.Update();
                prevStep.Update();
            }
            catch (Exception ex)
            {
                conn.DataConnection.RollbackTransaction();
                conn.DataConnection.Close();
                throw ex;
            }
            conn.DataConnection.CommitTransaction();
            conn.DataConnection.Close();

            ReloadSteps();
        }


        /// <summary>
        /// Moves the selected step one place later by swapping its StepOrder with the next list
        /// item's.
        /// </summary>
        private void btnDownStep_Click(object sender, ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // The placeholder is always last, since btnNewStep appends it, so the last-item test
            // also covers a selected placeholder, and a step directly above it is not moved.
            if (lstSteps.Items.Count == 0 || lstSteps.SelectedIndex == lstSteps.Items.Count - 1 || lstSteps.Items[lstSteps.SelectedIndex + 1].Value == "0")
            {
                return;
            }

            // load current step
            int stepId = int.Parse(lstSteps.SelectedValue);
            GeneralConnection conn = Functions.GetTreeProvider().Connection;
            DataClass step = new DataClass("cms.workflowstep", stepId, conn);
            int stepOrder = Convert.ToInt32(step.GetValue("StepOrder"));

            // load next step
            DataClass nextStep = new DataClass("cms.workflowstep", int.Parse(lstSteps.Items[lstSteps.SelectedIndex + 1].Value), conn);
            int nextStepOrder = Convert.ToInt32(nextStep.GetValue("StepOrder"));

            // change steps
            step.SetValue("StepOrder", nextStepOrder);
            nextStep.SetValue("StepOrder", stepOrder);

            // perform a single transaction
            conn.DataConnection.Open();
            // Both updates succeed or neither does; on failure the transaction is rolled back and
            // the exception rethrown.
            conn.DataConnection.BeginTransaction();
            try
            {
                step.Update();
                nextStep.Update();
            }
            catch (Exception ex)
            {
                conn.DataConnection.RollbackTransaction();
                conn.DataConnection.Close();
                throw ex;
            }
            conn.DataConnection.CommitTransaction();
            conn.DataConnection.Close();

            ReloadSteps();
        }


        /// <summary>
        /// Reloads list of authorized roles
        /// </summary>
        private void ReloadRoles()
        {
            // Roles can only be attached to a saved step, so for StepID 0 the panel is disabled,
            // the list emptied and the add button shows an alert.
            if (Convert.ToInt32(ViewState["StepID"]) == 0)
            {
                pnlRoles.Enabled = false;
                btnAddRole.Attributes.Add("onclick", "javascript:alert('" + ResMan.GetString("WorkflowDesigner.SaveStepBeforeAddRole") + "');");
                lstAllowedRoles.Items.Clear();

                return;
            }


            pnlRoles.Enabled = true;
            // For a saved step the add button runs the client script AddRole().
            btnAddRole.Attributes.Add("onclick", "javascript:AddRole();");

            DataSet ds = null;
            GeneralConnection conn = Functions.GetTreeProvider().Connection;
            object[,] pars = new object[1, 3];
            DataRow dr = null;

            // The list is emptied and refilled with role display names as text and role IDs as
            // values.
            lstAllowedRoles.Items.Clear();

            pars[0, 0] = "@stepid";
            pars[0, 1] = Convert.ToInt32(ViewState["StepID"]);
            ds = conn.ExecuteQuery("cms.workflowstep.selectsteproles", pars);

            foreach (DataRow row in ds.Tables[0].Rows)
            {
                dr = row;
                lstAllowedRoles.Items.Add(new ListItem(Convert.ToString(dr["RoleDisplayName"]), Convert.ToString(dr["RoleID"])));
            }
        }


        /// <summary>
        /// Posted back by a change to txtUpdate; it only refreshes the roles list.
        /// </summary>
        private void btnUpdate_Click(object sender, EventArgs e)
        {
            ReloadRoles();
        }


        /// <summary>
        /// Detaches every selected role from the current step, then reloads the list.
        /// </summary>
        private void btnRemoveRole_Click(object sender, ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            GeneralConnection conn = Functions.GetTreeProvider().Connection;

            ListItem li = null;
            // Row 0 holds the fixed step ID and row 1 the role ID, which is overwritten for each
            // selected item before its query runs.
            object[,] pars = new object[2, 3];
            pars[0, 0] = "@stepid";
            pars[0, 1] = Convert.ToInt32(ViewState["StepID"]);

            pars[1, 0] = "@roleid";

            foreach (ListItem listItem in lstAllowedRoles.Items)
            {
                li = listItem;
                if (li.Selected)
                {
                    pars[1, 1] = li.Value;

                    conn.ExecuteQuery("cms.workflowstep.removerole", pars);
                }
            }

            ReloadRoles();
        }


        /// <summary>
        /// Runs after the event handlers, so the list count reflects this request's changes; with
        /// no steps the delete button's click is cancelled on the client.
        /// </summary>
        protected void Page_PreRender(object sender, EventArgs e)
        {
            if (lstSteps.Items.Count > 0)
            {
                btnDeleteStep.Attributes.Add("onclick", "javascript:return confirmDelete();");
            }
            else
            {
                btnDeleteStep.Attributes.Add("onclick", "javascript:return false;");
            }
        }


        /// <summary>
        /// Wires the event handlers before base.OnInit raises the Init event.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
