/*
 * Wizard step that lists every class and records the selected ones as allowed parents of the new
 * class. Setting ClassID fills the list the first time. IsValid writes one AllowedChildClasses row
 * for each selected item and always lets the wizard continue.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class TemplateWizard_ParentTemplates : System.Web.UI.UserControl, ITemplateWizardStep
	{
		#region "Controls"

		protected Label lblSelectParentClasses;
		protected ListBox lstParentClasses;

		#endregion


		#region "Properties"

		public int ClassID
		{
			get
			{
				if (ViewState["ClassID"] == null)
				{
					// A missing value is stored as 0 first, so the getter returns 0 until the page
					// sets an ID.
					ViewState["ClassID"] = 0;
				}
				return Convert.ToInt32(ViewState["ClassID"]);
			}
			set
			{
				ViewState["ClassID"] = value;
				// The page sets ClassID twice, after step 1 and again on entering step 5. The list
				// is bound only while it is empty, so the second assignment does not rebind a list
				// that already has items.
				if (lstParentClasses.Items.Count == 0)
				{
					LoadClasses();
				}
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
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
			// Initialize label
			lblSelectParentClasses.Text = ResMan.GetString("TemplateWizard_ParentTemplates.SelectClasses");
		}
		
		#endregion

		#region "Private methods"

		private void LoadClasses()
		{
			string connectionString = Functions.GetConnectionString();
			GeneralConnection gc = new GeneralConnection(connectionString);

			// Binds all classes, including the new one, showing ClassDisplayName and using ClassID
			// as the value that IsValid sends as the parent ID.
			DataSet ds = gc.ExecuteQuery("cms.class.selectall", null);
			
			lstParentClasses.DataSource = ds.Tables[0];
			lstParentClasses.DataTextField = "ClassDisplayName";
			lstParentClasses.DataValueField = "ClassID";
			lstParentClasses.DataBind();
		}
                
		#endregion


		#region "Wizard methods"

		public bool IsValid()
		{
			ListItem li = null;
			GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
			// One two-row parameter array is overwritten for each selected item: the new class is
			// the child and the item's value is the parent. When nothing is selected, no row is
			// written.
			object[,] parameters = new object[2, 3];
			
			// Add selected items to AllowedChildClasses
			foreach (ListItem li_loopVariable in lstParentClasses.Items)
			{
				li = li_loopVariable;
				if (li.Selected)
				{
					parameters[0, 0] = "@ChildClassID";
					parameters[0, 1] = ClassID;
					parameters[1, 0] = "@ParentClassID";
					parameters[1, 1] = li.Value;
					gc.ExecuteQuery("CMS.AllowedChildClasses.Insert", parameters);
				}
			}

			return true;
		}

		bool ITemplateWizardStep.IsValid()
		{
			return this.IsValid();
		}


		public string GetStepHeader()
		{
			return ResMan.GetString("TemplateWizard_ParentTemplates.StepHeader");
		}

		string ITemplateWizardStep.GetStepHeader()
		{
			return this.GetStepHeader();
		}


		public string GetStepDescription()
		{
			return ResMan.GetString("TemplateWizard_ParentTemplates.StepDescription");
		}

		string ITemplateWizardStep.GetStepDescription()
		{
			return this.GetStepDescription();
		}

		#endregion
	}
}
