/*
 * Code-behind for the page that creates or edits a workflow's code name and display name and hosts
 * a designer for its steps. On first load the workflow ID comes from the id query parameter; after
 * that it is kept in ViewState across postbacks. An ID of 0 means a new workflow, and its step
 * designer stays disabled. On OK the page checks permission and validates the names, then either
 * inserts the workflow with two default steps in one transaction or updates the existing row.
 * Cancel returns to WorkflowList.aspx through emitted script.
 */
namespace Kentico.CMS.CMSDesk
{
    using System;
    using System.Data;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;

    using Kentico.CMS.Staging;
    using Kentico.CMS.DataEngine;
    using Kentico.CMS.TreeEngine;
    using Kentico.CMS.MetadataEngine;
    using Kentico.CMS.WorkflowEngine;

    public class WorkflowEdit : System.Web.UI.Page
    {
	    /// <summary>
	    /// Set from ViewState on every Page_Load. btnOK_Click relies on Load having run before it
	    /// to decide whether to create (0) or update.
	    /// </summary>
	    protected int WorkflowID;
		protected WorkflowDesigner WorkflowDesigner1;
		protected Label lblHeader;
		protected Label lblError;
		protected Label lblInfo;
		protected Button btnOK;
		protected Button btnCancel;
		protected Literal ltlScript;
		protected Label lblWorkflowID;
		protected Label lblWorkflowIDValue;
		protected Label lblWorkflowDisplayName;
		protected TextBox txtWorkflowDisplayName;
		protected Label lblWorkflowName;
		protected TextBox txtWorkflowName;
		protected Panel pnlSteps;

		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);			
		}


		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		
		#region "Private methods"

		private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}
		

		private void Page_Load(object sender, System.EventArgs e) 
		{
			// Check for read permission
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			Functions.RedirectExpressEdition("CMSDesk.WorkflowEdit");

			GeneralConnection cnn = null;
			DataClass wfdc = null;

			// ViewState is checked first so the ID survives postbacks, including a new ID stored
			// after an insert. The query string is read only when ViewState holds no value.
			if (ViewState["WorkflowID"] == null)
			{
				if (("" + Request.QueryString["id"]).Trim() == "")
				{               
					ViewState["WorkflowID"] = 0;
				}
				else
				{
                    // A missing or blank id has already become 0 through the check above; a
                    // non-numeric id such as abc makes int.Parse throw.
                    ViewState["WorkflowID"] = int.Parse("" + Request.QueryString["id"]);
				}
			}

			WorkflowID = int.Parse(Convert.ToString(ViewState["WorkflowID"]));
			
			WorkflowDesigner1.WorkflowID = WorkflowID;

			lblError.Text = "";
			lblInfo.Text = "";
			lblHeader.Text = ResMan.GetString("WorkflowEdit.Header");
			lblWorkflowID.Text = ResMan.GetString("WorkflowEdit.WorkflowID");
			lblWorkflowName.Text = ResMan.GetString("WorkflowEdit.WorkflowName");
			lblWorkflowDisplayName.Text = ResMan.GetString("WorkflowEdit.WorkflowDisplayName");
			btnOK.Text = ResMan.GetString("WorkflowEdit.OK");
			btnCancel.Text = ResMan.GetString("WorkflowEdit.Cancel");

			// Disable station designer
			if (WorkflowID == 0)
			{
				// With ID 0 the step designer panel stays disabled until btnOK_Click inserts the
				// workflow and enables it again.
				pnlSteps.Enabled = false;
			}

			// Fields are loaded from the database only on the first request, so on postbacks the
			// text boxes keep the user's edits.
			if ((!Page.IsPostBack) && (WorkflowID != 0))
			{
				cnn = new GeneralConnection(Functions.GetConnectionString());

				wfdc = new DataClass("CMS.Workflow", WorkflowID, cnn);
				txtWorkflowName.Text = Convert.ToString(wfdc.GetValue("WorkflowName"));
				txtWorkflowDisplayName.Text = Convert.ToString(wfdc.GetValue("WorkflowDisplayName"));
				lblWorkflowIDValue.Text = Convert.ToString(wfdc.GetValue("WorkflowID"));
			}

			
			if (WorkflowID == 0)
			{
				lblWorkflowIDValue.Text = ResMan.GetString("EditWorkflow.NoWorkflowIDValue");
			}
		}


		/// <summary>
		/// Navigation back to the list happens in the browser: the handler writes a script block
		/// into ltlScript that sets document.location to WorkflowList.aspx when the page renders.
		/// </summary>
		private void btnCancel_Click(object sender, System.EventArgs e) 
		{
			// Cancel, go to list
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " function Cancel()";
			ltlScript.Text += " {";
			ltlScript.Text += "   document.location.href='WorkflowList.aspx';";
			ltlScript.Text += " }";
			ltlScript.Text += " Cancel(); ";
			ltlScript.Text += "</script>";
		}


		private void btnOK_Click(object sender, System.EventArgs e) 
		{
			if (WorkflowID == 0) 
			{
				// Check create permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
					return;
				}
			} 
			else 
			{
				// Check modify permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
					return;
				}
			}

			string errorAction = "";
			GeneralConnection cnn = null;
			string[,] sArr = new string[1, 3];
			DataRow dr = null;
            string saveMessage = "";

			string TempWorkflowName = null;
			string NewWorkflowName = null;

			//validate form fields

			DataClass wfdc = null;
			DataSet dsWorkflow = null;
			DataClass wfsdc = null;

			// Trimming writes back into the text boxes, so the trimmed values are the ones
			// validated, saved and shown again.
			txtWorkflowName.Text = txtWorkflowName.Text.Trim();
			txtWorkflowDisplayName.Text = txtWorkflowDisplayName.Text.Trim();

			if (txtWorkflowName.Text + "" == "")
			{
				// Messages are appended with a trailing space, so both empty-field errors can
				// appear together in lblError when both names are blank.
				errorAction += ResMan.GetString("WorkflowEdit.ErrorEmptyWorkflowName") + " ";
			}
            if (txtWorkflowDisplayName.Text + "" == "")
			{
				errorAction += ResMan.GetString("WorkflowEdit.ErrorEmptyWorkflowDisplayName") + " ";
			}

			//check to see that WorkflowName is unique
			if (errorAction + "" == "")
			{
				sArr[0, 0] = "@WorkflowName";
				sArr[0, 1] =  txtWorkflowName.Text;
                
				// The tree provider's connection serves both the uniqueness lookup and the insert
				// or update that follows.
				cnn = Functions.GetTreeProvider().Connection;
                cnn.DataConnection.Open();
				dsWorkflow = cnn.ExecuteQuery("CMS.Workflow.SelectByWorkflowName", sArr);
                

                //rows should not match anything allow creation
                if (WorkflowID == 0)
                {
                    if (dsWorkflow.Tables[0].Rows.Count > 0)
                    {
                        errorAction += ResMan.GetString("WorkflowEdit.ErrorExistingWorkflowName") + " ";
                    }
                }
                else //update
                {

                    //loop through all rows returned
                    foreach (DataRow currentRow in dsWorkflow.Tables[0].Rows)
                    {
                        dr = currentRow;

                        //there should only be one workflow returned.
                        //make sure it is the one we are saving
                        if (Convert.ToInt32(dr["WorkflowID"]) != WorkflowID)
                        {
                            // When editing, a row with the same name is a clash only if it belongs
                            // to another workflow, so saving a workflow under its own current name
                            // passes.
                            errorAction += ResMan.GetString("WorkflowEdit.ErrorExistingWorkflowName") + " ";
                        }

                    }
                }

				if (errorAction + "" == "")
				{
	                if (WorkflowID == 0)
	                {
						cnn.DataConnection.Open();
						// The workflow and both default steps are written in one transaction. On
						// any exception it is rolled back and the connection closed before the
						// exception is rethrown, so no workflow is left without its steps.
						cnn.DataConnection.BeginTransaction();

						try {
							wfdc = new DataClass("CMS.Workflow", cnn);
							wfdc.SetValue("WorkflowName", txtWorkflowName.Text);
							wfdc.SetValue("workflowDisplayName", txtWorkflowDisplayName.Text);
							
							wfdc.Insert();

							// After Insert, the new WorkflowID is read back from wfdc. It is then
							// used as the foreign key of both steps and stored for the designer
							// and ViewState.
							lblWorkflowIDValue.Text = Convert.ToInt32(wfdc.GetValue("WorkflowID")).ToString();

							//add default workflow steps
	                        
							wfsdc = new DataClass("cms.workflowstep", cnn);
							// Each new workflow gets two steps, edit with StepOrder 1 and
							// published with StepOrder 2, whose display names come from resource
							// strings.
							wfsdc.SetValue("StepDisplayName", ResMan.GetString("WorkflowEdit.EditStepDisplayName"));
							wfsdc.SetValue("StepName", "edit");
							wfsdc.SetValue("StepOrder", 1);
							wfsdc.SetValue("WorkflowID", Convert.ToInt32(wfdc.GetValue("WorkflowID")));
							wfsdc.Insert();

							wfsdc = new DataClass("cms.workflowstep", cnn);
							wfsdc.SetValue("StepDisplayName", ResMan.GetString("WorkflowEdit.PublishedStepDisplayName"));
							wfsdc.SetValue("StepName", "published");
							wfsdc.SetValue("StepOrder", 2);
							wfsdc.SetValue("WorkflowID", Convert.ToInt32(wfdc.GetValue("WorkflowID")));
							wfsdc.Insert();

						} catch (Exception ex) {
	                        cnn.DataConnection.RollbackTransaction();
	                        cnn.DataConnection.Close();

							throw ex;
						}

						cnn.DataConnection.CommitTransaction();
						cnn.DataConnection.Close();

						// Enable station designer
						pnlSteps.Enabled = true;

						WorkflowDesigner1.WorkflowID = Convert.ToInt32(wfdc.GetValue("WorkflowID"));
						// With the new ID in ViewState, the next postback's Page_Load treats the
						// page as editing this workflow, so a second OK updates the row instead of
						// inserting it again.
						ViewState["WorkflowID"] = Convert.ToInt32(wfdc.GetValue("WorkflowID"));

						saveMessage = ResMan.GetString("WorkflowEdit.ChangesSaved");
					} 
					else
					{
						wfdc = new DataClass("CMS.Workflow", WorkflowID, cnn);

						TempWorkflowName = Convert.ToString(wfdc.GetValue("WorkflowName"));
						NewWorkflowName = txtWorkflowName.Text;

						//Don't allow name change to "default"
						if ((TempWorkflowName.ToLower().Trim() == "default") & (NewWorkflowName.ToLower().Trim() != "default" ))
						{
							// A workflow whose current name is default, compared trimmed and in
							// any case, may not be renamed; keeping the name default still passes.
							lblError.Text = ResMan.GetString("WorkflowEdit.ErrorCannotChangeDefaultWorkflowName");
							return;
						}

						wfdc.SetValue("WorkflowName", txtWorkflowName.Text);
						NewWorkflowName = Convert.ToString(wfdc.GetValue("WorkflowName"));
						wfdc.SetValue("WorkflowDisplayName", txtWorkflowDisplayName.Text);
						wfdc.Update();
						saveMessage = ResMan.GetString("WorkflowEdit.ChangesSaved");
					}
				}
				
				cnn.DataConnection.Close();
			}

			if (errorAction + "" != "")
			{
				lblError.Text = errorAction;
			}
			
			if (saveMessage + "" != "")
			{
				lblInfo.Text = saveMessage;
			}
		}
        

        #endregion
    }
}
