/*
 * Wizard step where the user picks the form field that supplies the node name and can turn on
 * versioning with a chosen workflow. The page first sets ClassName, then calls LoadFields when
 * leaving the attributes step, which fills the field list from the class's form definition file.
 * The workflow list is filled on the first request, with the workflow named default preselected.
 * IsValid saves the field choice as a class setting and, if versioning is checked, updates the
 * class record.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;

using Kentico.CMS.CMSControls;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class TemplateWizard_NodeName : System.Web.UI.UserControl, ITemplateWizardStep
	{
		#region "Controls"

		protected Label lblSelectField;
		protected DropDownList lstFields;
		protected Label lblUseVersioningAndWorkflow;
		protected CheckBox chkUseVersioning;
		protected Label lblWorkflow;
		protected DropDownList drpWorkflow;

		#endregion


		#region "Properties"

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


		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.chkUseVersioning.CheckedChanged += new System.EventHandler(this.chkUseVersioning_CheckedChanged);
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
			// Labels are set on every load; the workflow list is filled only on the first load, so
			// a postback keeps the user's choice.
			lblSelectField.Text = ResMan.GetString("TemplateWizard_NodeName.SelectField");
			lblUseVersioningAndWorkflow.Text = ResMan.GetString("ClassEdit.UseVersioningAndWorkflow");
			lblWorkflow.Text = ResMan.GetString("ClassEdit.Workflow");

			if (!Page.IsPostBack)
			{
				LoadWorkflows(0);
			}
		}


		/// <summary>
		/// Enables/disables  workflows drop down menu
		/// </summary>
		private void chkUseVersioning_CheckedChanged(Object sender, EventArgs e)
		{
			// Only the list's enabled state follows the checkbox; IsValid reads the checkbox
			// itself.
			if (chkUseVersioning.Checked)
			{
				drpWorkflow.Enabled = true;
			}
			else
			{
				drpWorkflow.Enabled = false;
			}
		}
		

		/// <summary>
		/// Loads workflows drop down menu
		/// </summary>
		private void LoadWorkflows(int selectedWorkflowId)
		{
			DataSet ds = null;
			DataRow dr = null;

			TreeProvider tp = Functions.GetTreeProvider();
			GeneralConnection gc = tp.Connection;

			// The list is rebuilt from cms.workflow.selectall, ordered by WorkflowDisplayName. An
			// item is selected when its ID equals selectedWorkflowId, or, when 0 is passed, when
			// its WorkflowName trimmed and lowercased is "default". A later match overrides an
			// earlier one. Example: with 0 and rows (1, basic) and (2, Default), the item at index
			// 1 ends up selected.
			ds = gc.ExecuteQuery("cms.workflow.selectall", null, "", "WorkflowDisplayName");

			drpWorkflow.Items.Clear();

			foreach (DataRow dr_loopVariable in ds.Tables[0].Rows)
			{
				dr = dr_loopVariable;

				drpWorkflow.Items.Add(new ListItem(Convert.ToString(dr["WorkflowDisplayName"]), Convert.ToInt32(dr["WorkflowID"]).ToString()));

                if ((selectedWorkflowId == Convert.ToInt32(dr["WorkflowID"])) || ((selectedWorkflowId == 0) && Convert.ToString(dr["WorkflowName"]).ToLower().Trim() == "default"))
                {
					drpWorkflow.SelectedIndex = drpWorkflow.Items.Count - 1;
				}
			}
		}

		#endregion


		#region "Wizard methods"

		public bool IsValid()
		{
			// The saved value is a column name, or "" for the first item, which stands for the
			// node name itself. The value is saved without any check, and the method always
			// returns true.
			MetadataProvider.SetSettingsValue(ClassName, "nodenamesourceattribute", lstFields.SelectedValue);

			// Enable versioning and workflows
			if (chkUseVersioning.Checked)
			{
				TreeProvider tp = Functions.GetTreeProvider();
				GeneralConnection gc = tp.Connection;

				// The class ID is looked up by name because this step keeps only ClassName.
				int classId = Convert.ToInt32(ClassInformationProvider.GetClassRow(ClassName, tp)["ClassID"]);
				DataClass dataClass = new DataClass("cms.class", classId, gc);
				dataClass.SetValue("UseVersioning", true);
				// WorkflowID is set from the list's string value, which LoadWorkflows filled with
				// the workflow's ID.
				dataClass.SetValue("WorkflowID", drpWorkflow.SelectedValue);
				dataClass.Update();

				MetadataProvider.ClearMetadata();
				ClassInformationProvider.ClearMetadata();
			}

			return true;
		}

		bool ITemplateWizardStep.IsValid()
		{
			return this.IsValid();
		}


		public string GetStepHeader()
		{
			return  ResMan.GetString("TemplateWizard_NodeName.StepHeader");
		}

		string ITemplateWizardStep.GetStepHeader()
		{
			return this.GetStepHeader();
		}


		public string GetStepDescription()
		{
			return ResMan.GetString("TemplateWizard_NodeName.StepDescription");
		}

		string ITemplateWizardStep.GetStepDescription()
		{
			return this.GetStepDescription();
		}


		public void LoadFields()
		{
			// Load fields from form definition
			XmlDocument doc = new XmlDocument();
			// Reads <metadata path>\<application>\<code>\forms\default.config, taking both parts
			// from ClassName split on '.'; Load throws if the file is missing.
			doc.Load(Functions.GetMetadataPath()  + @"\" + this.ClassName.Split('.')[0] + @"\" + this.ClassName.Split('.')[1] + @"\forms\default.config");
			XmlNode field = null;

			// The first item has an empty value. Items are appended to whatever the list already
			// holds.
			this.lstFields.Items.Add(new ListItem(ResMan.GetString("TemplateWizard_NodeName.UseNodeName"), ""));
			// Only field elements under form that have visible='true' are listed, using the column
			// attribute as both text and value; a listed field without a column attribute would
			// throw.
			foreach (XmlNode field_loopVariable in doc.SelectNodes("/form/field[@visible='true']"))
			{
				field = field_loopVariable;
				lstFields.Items.Add(new ListItem(field.Attributes["column"].Value, field.Attributes["column"].Value));
			}
		}
                
		#endregion
	}
}
