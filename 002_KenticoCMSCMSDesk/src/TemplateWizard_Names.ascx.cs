/*
 * First wizard step: it collects a display name and a code name, checks them, and on success
 * creates the class record, its metadata folder and default settings. The application comes from
 * the applicationid query string. Its code name is loaded into a label on the first request, and
 * that label text is put in front of the code name to form the full class name. IsValid does all
 * of the creation, so a true result means the class now exists in the database, and ClassID and
 * ClassName then hold its values for the page to read.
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
	public class TemplateWizard_Names : System.Web.UI.UserControl, ITemplateWizardStep
	{
		#region "Variables"

		/// <summary>
		/// Set from the query string on every load, so it also has a value when IsValid runs during
		/// a postback.
		/// </summary>
		protected int applicationID = 0;

		#endregion


		#region "Controls"

		protected Label lblDisplayName;
		protected Label lblCodeName;
		protected TextBox txtDisplayName;
		protected TextBox txtCodeName;
		protected Label lblError;
		protected Label lblApplicationCodeName;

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


		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
			// A missing applicationid becomes "" and, like any non-numeric value, makes
			// Int32.Parse throw.
			applicationID = Int32.Parse(Request.QueryString["applicationid"] + "");
			lblError.Text = "";

			if (!Page.IsPostBack)
			{
				lblDisplayName.Text = ResMan.GetString("TemplateWizard_Names.DisplayName");
				lblCodeName.Text = ResMan.GetString("TemplateWizard_Names.CodeName");

				// Get FolderProperty form
				DataSet ds = null;
				GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
				object[,] parameters = new object[1, 3];
				parameters[0, 0] = "@id";
				parameters[0, 1] = applicationID;
				ds = gc.ExecuteQuery("cms.application.select", parameters);

				// Only the first row of the result is read, so the application must exist. Its
				// name stays in the label, and IsValid uses that text as the class name prefix.
				lblApplicationCodeName.Text = Convert.ToString(ds.Tables[0].Rows[0]["applicationname"]);
			}
		}
                
		#endregion

		#region "Wizard methods"

		public bool IsValid()
		{
			string errorMsg = null;

			// Both boxes are trimmed in place, so the checks and the saved values use the trimmed
			// text.
			txtCodeName.Text = txtCodeName.Text.Trim();
			txtDisplayName.Text = txtDisplayName.Text.Trim();

			if (txtDisplayName.Text + "" == "")
			{
				// Each failed check appends its message plus a space, so all problems are reported
				// together; errorMsg stays null when none of them fail.
				errorMsg = errorMsg + ResMan.GetString("TemplateWizard_Names.ErrorEmptyDisplayName") + " ";
			}
			if (txtCodeName.Text + "" == "")
			{
				errorMsg = errorMsg + ResMan.GetString("TemplateWizard_Names.ErrorEmptyCodeName") + " ";
			}
			// InStr is 1-based and returns 0 when the text is not found, so > 0 means the code
			// name contains a dot, or a space in the next check. Dots are refused because other
			// steps split the full name on '.' into exactly an application part and a code part.
			if (Strings.InStr(txtCodeName.Text, ".") > 0)
			{
				errorMsg = errorMsg + ResMan.GetString("TemplateWizard_Names.ErrorPointInCodeName") + " ";
			}
			if (Strings.InStr(txtCodeName.Text, " ") > 0)
			{
				errorMsg = errorMsg + ResMan.GetString("TemplateWizard_Names.ErrorSpaceInCodeName") + " ";
			}

			// Check if class already exists
			string[,] parameters = new string[1, 3];
			GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());
			DataSet ds = new DataSet();
			parameters[0, 0] = "@ClassName";
			// The existence check uses the same application.code form as the insert, e.g. CMS and
			// Article give CMS.Article. It runs even when earlier checks have already failed.
			parameters[0, 1] = lblApplicationCodeName.Text + "." + txtCodeName.Text;
			ds = gc.ExecuteQuery("CMS.Class.SelectByClassName", parameters);
			if (ds.Tables[0].Rows.Count > 0)
			{
				errorMsg = errorMsg + ResMan.GetString("TemplateWizard_Names.ErrorExistingCodeName") + " ";
			}

			// Create new class record in database
			if (errorMsg + "" == "")
			{
				DataClass dataClass = null;
				dataClass = new DataClass("CMS.Class", gc);
				dataClass.SetValue("ClassName", lblApplicationCodeName.Text + "." + txtCodeName.Text);
				dataClass.SetValue("ClassDisplayName", txtDisplayName.Text);
				dataClass.SetValue("ApplicationID", applicationID);
				// New classes start coupled, without versioning and without a workflow; the
				// node-name step can turn versioning on later.
				dataClass.SetValue("IsCoupledClass", true);
				dataClass.SetValue("UseVersioning", false);
				dataClass.SetValue("WorkflowID", null);

				dataClass.Insert();

				// Both values are read back from the data class after Insert and kept in ViewState
				// until the page copies them.
				ClassID = Convert.ToInt32(dataClass.GetValue("ClassID"));
				ClassName = Convert.ToString(dataClass.GetValue("ClassName"));

				// Create class metadata folder
				Functions.EnsureDiskPath(Functions.GetMetadataPath() + @"\" + lblApplicationCodeName.Text + @"\" + txtCodeName.Text + @"\config.xml", Functions.GetMetadataPath());

				// Set defaults
				MetadataProvider.SetSettingsValue(ClassName, "cmseditpage", "");
				MetadataProvider.SetSettingsValue(ClassName, "cmslistpage", "");
				MetadataProvider.SetSettingsValue(ClassName, "tablename", "");
				MetadataProvider.SetSettingsValue(ClassName, "nodenamesourceattribute", "");
				MetadataProvider.SetSettingsValue(ClassName, "supportfriendlyurls", "true");		

				// Both providers' metadata is cleared after the class and its settings are
				// written, so later steps read them again.
				ClassInformationProvider.ClearMetadata();
				MetadataProvider.ClearMetadata();

				return true;
			}
			else
			{
				lblError.Text = errorMsg;
				return false;
			}
		}


		bool ITemplateWizardStep.IsValid()
		{
			return this.IsValid();
		}


		public string GetStepHeader()
		{
			return ResMan.GetString("TemplateWizard_Names.StepHeader");
		}

		string ITemplateWizardStep.GetStepHeader()
		{
			return this.GetStepHeader();
		}


		public string GetStepDescription()
		{
			return ResMan.GetString("TemplateWizard_Names.StepDescription");
		}

		string ITemplateWizardStep.GetStepDescription()
		{
			return this.GetStepDescription();
		}

		#endregion
	}
}
