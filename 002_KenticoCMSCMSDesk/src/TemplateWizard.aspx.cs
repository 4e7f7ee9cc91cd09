/*
 * Runs a six-step wizard that creates a document class. It shows one step control at a time and
 * moves forward only when that control's IsValid returns true. The step number, class name and
 * class ID live in the page's ViewState, so they survive each postback of the Next button. Class
 * data from step 1 is copied into the later step controls as the wizard advances, and the table
 * step can change the flow through its two events. The step order is Names, Table, Attributes,
 * NodeName, ParentTemplates, Finished.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Microsoft.VisualBasic;
using Kentico.CMS.CMSControls;
using Kentico.CMS.EventLog;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class TemplateWizard : System.Web.UI.Page
	{
		#region "Controls"

		protected TemplateWizard_Names TemplateWizard_Names1;
		protected TemplateWizard_Attributes TemplateWizard_Attributes1;
		protected TemplateWizard_ParentTemplates TemplateWizard_ParentTemplates1;
		protected TemplateWizard_Table TemplateWizard_Table1;
		protected TemplateWizard_Finished TemplateWizard_Finished1;
		protected Label lblErrorPermissions;
		protected TemplateWizard_NodeName TemplateWizard_NodeName1;
		protected Label lblHeader;
		protected Button btnNext;
		protected Label lblStepHeader;
		protected Label lblStepDescription;

		#endregion


		#region "Properties"

		/// <summary>
		/// Read through Convert.ToInt32, so it is 0 until Page_Load sets it to 1;
		/// GetCurrentStepControl maps 0 to the names step.
		/// </summary>
		public int CurrentStep
		{
			get
			{
				return Convert.ToInt32(ViewState["CurrentStep"]);
			}
			set
			{
				ViewState["CurrentStep"] = value;
			}
		}


		/// <summary>
		/// Full class name as returned by the names step, in the form application.code, e.g.
		/// CMS.Article.
		/// </summary>
		public string ClassName
		{
			get
			{
				return Convert.ToString(ViewState["ClassName"]);
			}
			set
			{
				ViewState["ClassName"] = value;
			}
		}


		public int ClassID
		{
			get
			{
				return Convert.ToInt32(ViewState["ClassID"]);
			}
			set
			{
				ViewState["ClassID"] = value;
			}
		}

		#endregion


		#region "Page events"

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}


		/// <summary>
		/// The table step's events are attached here, during init, so they are hooked up on every
		/// request before the button and control events run.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.TemplateWizard_Table1.nextStep += new Kentico.CMS.CMSDesk.TemplateWizard_Table.nextStepEventHandler(NextStep_table);
			this.TemplateWizard_Table1.fillClassname += new Kentico.CMS.CMSDesk.TemplateWizard_Table.fillClassnameEventHandler(GetClass_table);
			this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
            // Check security
            if (!(Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create")))
            {
                // Users without Create permission on CMS.MetaDesigner are sent away, and the
                // return stops the rest of the load.
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                return;
            }

			Functions.RedirectExpressEdition("CMSDesk.TemplateWizard");

			// Initialize labels
			if (!Page.IsPostBack)
			{
				lblHeader.Text = ResMan.GetString("TemplateWizard.Header");
				btnNext.Text = ResMan.GetString("TemplateWizard.Next");

				// Check system permissions
				string errorPermissions = Functions.CheckSystemPermissions();
				// Appending "" turns a null result into "", so null and empty both mean no
				// problem; any other text is shown, Next is disabled and step 1 is never set.
				if (errorPermissions + "" != "")
				{
					lblErrorPermissions.Visible = true;
					lblErrorPermissions.Text = errorPermissions;
					btnNext.Enabled = false;
				}
				else
				{
					CurrentStep = 1;
					ShowStep(1);
				}
			}
		}
                
		#endregion


		#region "Methods"

		/// <summary>
		/// Hides all six step controls, then shows the one for stepNumber; step 6 also disables
		/// Next because it is the last step.
		/// </summary>
		private void ShowStep(int stepNumber)
		{
			TemplateWizard_Names1.Visible = false;
			TemplateWizard_Attributes1.Visible = false;
			TemplateWizard_ParentTemplates1.Visible = false;
			TemplateWizard_Table1.Visible = false;
			TemplateWizard_Finished1.Visible = false;
			TemplateWizard_NodeName1.Visible = false;

			switch (stepNumber)
			{
				case 1:
					TemplateWizard_Names1.Visible = true;
					break;
				case 2:
					TemplateWizard_Table1.Visible = true;
					break;
				case 3:
					TemplateWizard_Attributes1.Visible = true;
					break;
				case 4:
					TemplateWizard_NodeName1.Visible = true;
					break;
				case 5:
					TemplateWizard_ParentTemplates1.Visible = true;
					break;
				case 6:
					TemplateWizard_Finished1.Visible = true;
					btnNext.Enabled = false;
					break;
			}

			// Set step header and description
			lblStepHeader.Text = this.GetCurrentStepControl().GetStepHeader();
			// GetCurrentStepControl reads CurrentStep, not stepNumber, so CurrentStep must already
			// hold the same value before ShowStep is called.
			lblStepDescription.Text = this.GetCurrentStepControl().GetStepDescription();
		}


		/// <summary>
		/// Maps CurrentStep to its control; any value outside 1 to 6, such as 0 before the first
		/// load, falls back to the names step.
		/// </summary>
		private ITemplateWizardStep GetCurrentStepControl()
		{
			switch (CurrentStep)
			{
				case 1:
					return TemplateWizard_Names1;
				case 2:
					return TemplateWizard_Table1;
				case 3:
					return TemplateWizard_Attributes1;
				case 4:
					return TemplateWizard_NodeName1;
				case 5:
					return TemplateWizard_ParentTemplates1;
				case 6:
					return TemplateWizard_Finished1;
				default:
					return TemplateWizard_Names1;
			}
		}
                
		#endregion


		#region "DataClass wizard events"

		// determine next page
		public void NextStep_table()
		{
			// Handler for the table step's nextStep event; it only sets CurrentStep to 4 and does
			// not call ShowStep.
			CurrentStep = 4;
		}
		
		// determine class name
		public void GetClass_table()
		{
			// Handler for fillClassname; it pushes the class name kept in ViewState into the table
			// step's PKClassName.
			TemplateWizard_Table1.PKClassName = ClassName;
		}

		#endregion


		#region "Button handling"

		/// <summary>
		/// Advances only when the current step's IsValid returns true and the step is below 6.
		/// Several steps write to the database inside IsValid, so validating a step is also where
		/// its work is saved.
		/// </summary>
		private void btnNext_Click(object sender, EventArgs e)
		{
			// Go to next step
			if (GetCurrentStepControl().IsValid() && (CurrentStep < 6))
			{
				// Get class info from Step 1
				if (CurrentStep == 1)
				{
					// The names step has just created the class record in its IsValid, so its
					// ClassName and ClassID are ready here. They are stored on the page and copied
					// to each later step that needs them.
					ClassName = TemplateWizard_Names1.ClassName;
					ClassID = TemplateWizard_Names1.ClassID;

					TemplateWizard_Table1.ClassID = ClassID;
					TemplateWizard_Table1.ClassName = ClassName;
					TemplateWizard_ParentTemplates1.ClassID = ClassID;
					TemplateWizard_NodeName1.ClassName = ClassName;
				}

				// Pass class name to Step 3
				if (CurrentStep == 2)
				{
					// Setting this also points the attributes designer at the form ClassName +
					// ".default".
					TemplateWizard_Attributes1.ClassName = ClassName;
				}

				// Pass fields info from step 3 -> 4
				if (CurrentStep == 3)
				{
					// Fills the node-name step's field list from the class's forms\default.config
					// file before that step is shown.
					TemplateWizard_NodeName1.LoadFields();
				}

				// Proceed to next step
				CurrentStep = CurrentStep + 1;

				// Entering step 5 also finishes the wizard. The finished step gets the class ID
				// and name, and FinishWizard runs now, before the parent templates list is shown.
				// The selected parents are written later, when step 5's IsValid runs on the next
				// click.
				if (CurrentStep == 5)
				{
					TemplateWizard_ParentTemplates1.ClassID = ClassID;
			
					TemplateWizard_Finished1.ClassID = ClassID;
					TemplateWizard_Finished1.ClassName = ClassName;
					TemplateWizard_Finished1.FinishWizard();
				}

				ShowStep(CurrentStep);
			}
		}
		
		#endregion
	}
}
